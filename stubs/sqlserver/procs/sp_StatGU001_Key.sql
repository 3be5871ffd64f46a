-- 012 GoPlusService: the statistics per customer of host @HostId: @Job 1 quantities and
-- 2 values per department, this year (Att) and the year before up to the same day (Per); 3 the
-- customers that bought more, 4 less, 5 nothing this year, 6 only this year.
-- PARAMS: @HostId, @Job
SELECT * FROM (
SELECT C.*, ValAtt1+ValAtt2+ValAtt3+ValAtt4+ValAtt5 AS ValAtt0, ValPer1+ValPer2+ValPer3+ValPer4+ValPer5 AS ValPer0,
       IFNULL(CliFor.RagSoc, '') AS RagSoc, IFNULL(CliFor.Citta, '') AS Citta, IFNULL(CliFor.Provincia, '') AS Provincia
FROM (SELECT JConto,
       SUM(CASE WHEN Periodo = 'A' AND Reparto = 1 THEN Qt ELSE 0 END) AS QtAtt1,
       SUM(CASE WHEN Periodo = 'A' AND Reparto = 2 THEN Qt ELSE 0 END) AS QtAtt2,
       SUM(CASE WHEN Periodo = 'A' AND Reparto = 3 THEN Qt ELSE 0 END) AS QtAtt3,
       SUM(CASE WHEN Periodo = 'A' AND Reparto = 4 THEN Qt ELSE 0 END) AS QtAtt4,
       SUM(CASE WHEN Periodo = 'A' AND Reparto = 5 THEN Qt ELSE 0 END) AS QtAtt5,
       SUM(CASE WHEN Periodo = 'P' AND DDoc <= DPerFin AND Reparto = 1 THEN Qt ELSE 0 END) AS QtPer1,
       SUM(CASE WHEN Periodo = 'P' AND DDoc <= DPerFin AND Reparto = 2 THEN Qt ELSE 0 END) AS QtPer2,
       SUM(CASE WHEN Periodo = 'P' AND DDoc <= DPerFin AND Reparto = 3 THEN Qt ELSE 0 END) AS QtPer3,
       SUM(CASE WHEN Periodo = 'P' AND DDoc <= DPerFin AND Reparto = 4 THEN Qt ELSE 0 END) AS QtPer4,
       SUM(CASE WHEN Periodo = 'P' AND DDoc <= DPerFin AND Reparto = 5 THEN Qt ELSE 0 END) AS QtPer5,
       SUM(CASE WHEN Periodo = 'A' AND Reparto = 1 THEN Val ELSE 0 END) AS ValAtt1,
       SUM(CASE WHEN Periodo = 'A' AND Reparto = 2 THEN Val ELSE 0 END) AS ValAtt2,
       SUM(CASE WHEN Periodo = 'A' AND Reparto = 3 THEN Val ELSE 0 END) AS ValAtt3,
       SUM(CASE WHEN Periodo = 'A' AND Reparto = 4 THEN Val ELSE 0 END) AS ValAtt4,
       SUM(CASE WHEN Periodo = 'A' AND Reparto = 5 THEN Val ELSE 0 END) AS ValAtt5,
       SUM(CASE WHEN Periodo = 'P' AND DDoc <= DPerFin AND Reparto = 1 THEN Val ELSE 0 END) AS ValPer1,
       SUM(CASE WHEN Periodo = 'P' AND DDoc <= DPerFin AND Reparto = 2 THEN Val ELSE 0 END) AS ValPer2,
       SUM(CASE WHEN Periodo = 'P' AND DDoc <= DPerFin AND Reparto = 3 THEN Val ELSE 0 END) AS ValPer3,
       SUM(CASE WHEN Periodo = 'P' AND DDoc <= DPerFin AND Reparto = 4 THEN Val ELSE 0 END) AS ValPer4,
       SUM(CASE WHEN Periodo = 'P' AND DDoc <= DPerFin AND Reparto = 5 THEN Val ELSE 0 END) AS ValPer5
      FROM StatGU WHERE HostId = @HostId AND Stat = 1 GROUP BY JConto) AS C
LEFT JOIN CliFor ON CliFor.TpConto = 'C' AND CliFor.JConto = C.JConto) AS R
WHERE @Job IN (1, 2) OR (@Job = 3 AND ValAtt0 > ValPer0 AND ValPer0 > 0) OR (@Job = 4 AND ValAtt0 < ValPer0 AND ValAtt0 > 0)
   OR (@Job = 5 AND ValAtt0 = 0 AND ValPer0 > 0) OR (@Job = 6 AND ValPer0 = 0 AND ValAtt0 > 0)
ORDER BY JConto;
