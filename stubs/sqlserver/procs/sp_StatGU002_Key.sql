-- 012 GoPlusService: the statistics per agent of host @HostId: @JAgente -1 lists the
-- agents (JAgente, DesAgente); else that agent's customers with quantities (@ReportKey 1) and
-- values (2) per department, this year (Att) and the year before up to the same day (Per).
-- PARAMS: @HostId, @JAgente, @ReportKey
SELECT DISTINCT StatGU.JAgente, IFNULL(CliFor.RagSoc, '') AS DesAgente, NULL AS JConto, NULL AS RagSoc, NULL AS Citta, NULL AS Provincia,
       NULL AS QtAtt1, NULL AS QtAtt2, NULL AS QtAtt3, NULL AS QtAtt4, NULL AS QtAtt5, NULL AS QtPer1, NULL AS QtPer2, NULL AS QtPer3, NULL AS QtPer4, NULL AS QtPer5, NULL AS ValAtt1, NULL AS ValAtt2, NULL AS ValAtt3, NULL AS ValAtt4, NULL AS ValAtt5, NULL AS ValPer1, NULL AS ValPer2, NULL AS ValPer3, NULL AS ValPer4, NULL AS ValPer5
FROM StatGU LEFT JOIN CliFor ON CliFor.TpConto = 'F' AND CliFor.JConto = StatGU.JAgente
WHERE @JAgente = -1 AND StatGU.HostId = @HostId AND StatGU.Stat = 2
UNION ALL
SELECT C.JAgente, '', C.JConto, IFNULL(CliFor.RagSoc, ''), IFNULL(CliFor.Citta, ''), IFNULL(CliFor.Provincia, ''),
       C.QtAtt1, C.QtAtt2, C.QtAtt3, C.QtAtt4, C.QtAtt5, C.QtPer1, C.QtPer2, C.QtPer3, C.QtPer4, C.QtPer5, C.ValAtt1, C.ValAtt2, C.ValAtt3, C.ValAtt4, C.ValAtt5, C.ValPer1, C.ValPer2, C.ValPer3, C.ValPer4, C.ValPer5
FROM (SELECT JAgente, JConto,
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
      FROM StatGU WHERE @JAgente <> -1 AND HostId = @HostId AND Stat = 2 AND JAgente = @JAgente GROUP BY JAgente, JConto) AS C
LEFT JOIN CliFor ON CliFor.TpConto = 'C' AND CliFor.JConto = C.JConto
ORDER BY 1, 3;
