-- 012 GoPlusService: the statistics per item class and group of host @HostId: @JClasse ''
-- lists the classes (JClasse, DesClasse: TabDes 'CLA'); else the groups of that class in month @Mese, this year (Att) and the year
-- before (Pre), in the month and from January to it (...Per).
-- PARAMS: @HostId, @JClasse, @Mese
SELECT DISTINCT JClasse, IFNULL((SELECT DesTab FROM TabDes WHERE TpTab = 'CLA' AND JTab = StatGU.JClasse), '') AS DesClasse, NULL AS JGruppo, NULL AS DesGruppo, NULL AS QtAtt, NULL AS QtPre, NULL AS QtAttPer, NULL AS QtPrePer, NULL AS ValAtt, NULL AS ValPre, NULL AS ValAttPer, NULL AS ValPrePer
FROM StatGU WHERE @JClasse = '' AND HostId = @HostId AND Stat = 3
UNION ALL
SELECT G.JClasse, '', G.JGruppo, IFNULL(TabDes.DesTab, ''), G.QtAtt, G.QtPre, G.QtAttPer, G.QtPrePer, G.ValAtt, G.ValPre, G.ValAttPer, G.ValPrePer
FROM (SELECT JClasse, JGruppo,
       SUM(CASE WHEN Periodo = 'A' AND Mese = @Mese THEN Qt ELSE 0 END) AS QtAtt,
       SUM(CASE WHEN Periodo = 'P' AND Mese = @Mese THEN Qt ELSE 0 END) AS QtPre,
       SUM(CASE WHEN Periodo = 'A' AND Mese <= @Mese THEN Qt ELSE 0 END) AS QtAttPer,
       SUM(CASE WHEN Periodo = 'P' AND Mese <= @Mese THEN Qt ELSE 0 END) AS QtPrePer,
       SUM(CASE WHEN Periodo = 'A' AND Mese = @Mese THEN Val ELSE 0 END) AS ValAtt,
       SUM(CASE WHEN Periodo = 'P' AND Mese = @Mese THEN Val ELSE 0 END) AS ValPre,
       SUM(CASE WHEN Periodo = 'A' AND Mese <= @Mese THEN Val ELSE 0 END) AS ValAttPer,
       SUM(CASE WHEN Periodo = 'P' AND Mese <= @Mese THEN Val ELSE 0 END) AS ValPrePer
      FROM StatGU WHERE @JClasse <> '' AND HostId = @HostId AND Stat = 3 AND JClasse = @JClasse GROUP BY JClasse, JGruppo) AS G
LEFT JOIN TabDes ON TabDes.TpTab = 'GRU' AND TabDes.JTab = G.JGruppo
ORDER BY 1, 3;
