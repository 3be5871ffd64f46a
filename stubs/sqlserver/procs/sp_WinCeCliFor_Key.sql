-- 013 PlusCE: search window of accounts of kind @TpConto, from @KeyValue on by @KeyName (JConto or RagSoc).
SELECT JConto, RagSoc, Citta FROM CliFor
WHERE TpConto = @TpConto AND (COALESCE(@TpForni, '') = '' OR TpForni = @TpForni)
  AND CASE @KeyName WHEN 'JConto' THEN printf('%09d', JConto) WHEN 'RagSoc' THEN RagSoc ELSE printf('%09d', JConto) END >= CASE @KeyName WHEN 'RagSoc' THEN COALESCE(@KeyValue, '') ELSE printf('%09d', CAST(COALESCE(@KeyValue, 0) AS INTEGER)) END
ORDER BY CASE @KeyName WHEN 'JConto' THEN printf('%09d', JConto) WHEN 'RagSoc' THEN RagSoc ELSE printf('%09d', JConto) END;
