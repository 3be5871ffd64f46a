-- 012 GoPlusService: the values per customer of host @HostId in month @Mese, this year
-- (Att) and the year before (Pre), in the month and from January to it (...Per).
-- PARAMS: @HostId, @Mese
SELECT C.JConto, IFNULL(CliFor.RagSoc, '') AS RagSoc, IFNULL(CliFor.Citta, '') AS Citta, IFNULL(CliFor.Provincia, '') AS Provincia,
       C.ValAtt, C.ValPre, C.ValAttPer, C.ValPrePer
FROM (SELECT JConto,
       SUM(CASE WHEN Periodo = 'A' AND Mese = @Mese THEN Qt ELSE 0 END) AS QtAtt,
       SUM(CASE WHEN Periodo = 'P' AND Mese = @Mese THEN Qt ELSE 0 END) AS QtPre,
       SUM(CASE WHEN Periodo = 'A' AND Mese <= @Mese THEN Qt ELSE 0 END) AS QtAttPer,
       SUM(CASE WHEN Periodo = 'P' AND Mese <= @Mese THEN Qt ELSE 0 END) AS QtPrePer,
       SUM(CASE WHEN Periodo = 'A' AND Mese = @Mese THEN Val ELSE 0 END) AS ValAtt,
       SUM(CASE WHEN Periodo = 'P' AND Mese = @Mese THEN Val ELSE 0 END) AS ValPre,
       SUM(CASE WHEN Periodo = 'A' AND Mese <= @Mese THEN Val ELSE 0 END) AS ValAttPer,
       SUM(CASE WHEN Periodo = 'P' AND Mese <= @Mese THEN Val ELSE 0 END) AS ValPrePer
      FROM StatGU WHERE HostId = @HostId AND Stat = 4 GROUP BY JConto) AS C
LEFT JOIN CliFor ON CliFor.TpConto = 'C' AND CliFor.JConto = C.JConto
ORDER BY C.JConto;
