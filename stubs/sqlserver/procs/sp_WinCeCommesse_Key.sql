-- 013 PlusCE: search window of jobs (of customer @JCliente when not 0), from @KeyValue on by @KeyName (YCommessa or DesCommessa).
SELECT AnnoCommessa, JSeqCommessa, YCommessa, DesCommessa FROM Commesse
WHERE (COALESCE(@JCliente, 0) = 0 OR JCliente = @JCliente)
  AND CASE @KeyName WHEN 'DesCommessa' THEN DesCommessa WHEN 'YCommessa' THEN printf('%09d', YCommessa) ELSE DesCommessa END >= CASE @KeyName WHEN 'YCommessa' THEN printf('%09d', CAST(COALESCE(@KeyValue, 0) AS INTEGER)) ELSE COALESCE(@KeyValue, '') END
ORDER BY CASE @KeyName WHEN 'DesCommessa' THEN DesCommessa WHEN 'YCommessa' THEN printf('%09d', YCommessa) ELSE DesCommessa END;
