-- 012 GoPlusService: the totals of job @CommessaId booked from @DRegIni to @DRegFin (CommesseMov),
-- at cost (the markups @RicaricoMat/@RicaricoMan raise materials and labour by that percentage).
SELECT IFNULL(SUM(CASE WHEN TpTot = 30 THEN QtOre END), 0) AS "@QtOre30",
       IFNULL(SUM(CASE WHEN TpTot = 9 THEN Importo END), 0) AS "@ATotale09",
       IFNULL(SUM(CASE WHEN TpTot = 10 THEN Importo * (1 + IFNULL(@RicaricoMat, 0) / 100.0) END), 0) AS "@ATotale10",
       IFNULL(SUM(CASE WHEN TpTot = 20 THEN Importo END), 0) AS "@ATotale20",
       IFNULL(SUM(CASE WHEN TpTot = 30 THEN Importo * (1 + IFNULL(@RicaricoMan, 0) / 100.0) END), 0) AS "@ATotale30",
       IFNULL(SUM(CASE WHEN TpTot = 40 THEN Importo END), 0) AS "@ATotale40",
       IFNULL(SUM(CASE WHEN TpTot = 50 THEN Importo END), 0) AS "@ATotale50",
       IFNULL(SUM(CASE WHEN TpTot = 90 THEN Importo END), 0) AS "@ATotale90"
FROM CommesseMov
WHERE CommessaId = @CommessaId AND DReg BETWEEN @DRegIni AND @DRegFin;
