-- 013 PlusCE: search window of the delivery addresses of account @TpConto/@JConto, from @KeyValue on by @KeyName (JRecapito or RagSoc).
SELECT JRecapito, RagSoc, Citta FROM Recapiti
WHERE TpConto = @TpConto AND JConto = @JConto
  AND CASE @KeyName WHEN 'RagSoc' THEN RagSoc WHEN 'JRecapito' THEN printf('%09d', JRecapito) ELSE RagSoc END >= CASE @KeyName WHEN 'JRecapito' THEN printf('%09d', CAST(COALESCE(@KeyValue, 0) AS INTEGER)) ELSE COALESCE(@KeyValue, '') END
ORDER BY CASE @KeyName WHEN 'RagSoc' THEN RagSoc WHEN 'JRecapito' THEN printf('%09d', JRecapito) ELSE RagSoc END;
