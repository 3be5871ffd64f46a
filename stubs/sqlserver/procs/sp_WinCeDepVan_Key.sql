-- 013 PlusCE: search window of the bays of depot @JDep, from @KeyValue on by @KeyName (JVano or DesVano).
SELECT JDep, JVano, DesVano FROM DepVan
WHERE (COALESCE(@JDep, '') = '' OR JDep = @JDep)
  AND CASE @KeyName WHEN 'JVano' THEN JVano WHEN 'DesVano' THEN DesVano ELSE JVano END >= COALESCE(@KeyValue, '')
ORDER BY CASE @KeyName WHEN 'JVano' THEN JVano WHEN 'DesVano' THEN DesVano ELSE JVano END;
