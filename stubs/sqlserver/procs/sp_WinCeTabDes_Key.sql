-- 013 PlusCE: search window of coded table @TpTab, from @KeyValue on by @KeyName (JTab or DesTab).
SELECT JTab, DesTab FROM TabDes
WHERE TpTab = @TpTab
  AND CASE @KeyName WHEN 'JTab' THEN JTab WHEN 'DesTab' THEN DesTab ELSE JTab END >= COALESCE(@KeyValue, '')
ORDER BY CASE @KeyName WHEN 'JTab' THEN JTab WHEN 'DesTab' THEN DesTab ELSE JTab END;
