-- 013 PlusCE: delivery address @JRecapito of account @TpConto/@JConto; @Exists 0 when there is none.
SELECT t.JRecapito IS NOT NULL AS "@Exists",
       COALESCE(t.RagSoc, '') AS "@RagSoc",
       COALESCE(t.Indirizzo, '') AS "@Indirizzo",
       COALESCE(t.Cap, '') AS "@Cap",
       COALESCE(t.Citta, '') AS "@Citta",
       COALESCE(t.Provincia, '') AS "@Provincia"
FROM (SELECT 1) one LEFT JOIN Recapiti t ON t.TpConto = @TpConto AND t.JConto = @JConto AND t.JRecapito = @JRecapito;
