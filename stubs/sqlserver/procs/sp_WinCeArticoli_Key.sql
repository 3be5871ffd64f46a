-- 013 PlusCE: search window of items with their stock in depot @JDep, from @KeyValue on by @KeyName (Ca or DesArt).
SELECT Ca, DesArt, Um, COALESCE((SELECT SUM(QtEsi) FROM Esistenze e WHERE e.CaId = a.CaId AND e.JDep = @JDep), 0) AS "QtEsi [DECIMAL]" FROM Articoli a
WHERE 1 = 1
  AND CASE @KeyName WHEN 'Ca' THEN Ca WHEN 'DesArt' THEN DesArt ELSE Ca END >= COALESCE(@KeyValue, '')
ORDER BY CASE @KeyName WHEN 'Ca' THEN Ca WHEN 'DesArt' THEN DesArt ELSE Ca END;
