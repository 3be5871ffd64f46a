-- 012 GoPlusService (Scrigno): checks staged movement @RigaMov of host @HostId (@DesLog: the
-- errors found, '' when none); with @Importa set, a movement without errors is imported.
SELECT TRIM(
         CASE WHEN NOT EXISTS (SELECT 1 FROM ScrignoHotel H WHERE H.JTab = M.JHotel) THEN 'Hotel ' || M.JHotel || ' non codificato' || char(13) || char(10) ELSE '' END
      || CASE WHEN M.DReg = 0 THEN 'Data registrazione errata' || char(13) || char(10) ELSE '' END
      || CASE WHEN IFNULL(M.YDoc, '') = '' THEN 'Numero documento mancante' ELSE '' END,
       char(13) || char(10)) AS "@DesLog"
FROM   ScrignoMov M
WHERE  M.HostId = @HostId AND M.RigaMov = @RigaMov;
INSERT INTO ScrignoMovImp (JHotel, DReg, YDoc, DDoc, CodOpe, CodDoc, TpOpe, TotMov, RagSoc)
SELECT M.JHotel, M.DReg, M.YDoc, M.DDoc, M.CodOpe, M.CodDoc, M.TpOpe, M.TotMov, M.RagSoc
FROM   ScrignoMov M
WHERE  @Importa = 1 AND M.HostId = @HostId AND M.RigaMov = @RigaMov
AND    EXISTS (SELECT 1 FROM ScrignoHotel H WHERE H.JTab = M.JHotel) AND M.DReg <> 0 AND IFNULL(M.YDoc, '') <> '';
