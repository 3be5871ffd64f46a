-- 012 GoPlusService (Modula WMS): replaces substituted item codes in the WMS exchange tables.
UPDATE ModulaExpArticoli SET Ca = (SELECT CaNew FROM ModulaSosCodici s WHERE s.Eseguito = 0 AND s.CaOld = ModulaExpArticoli.Ca)
WHERE Ca IN (SELECT CaOld FROM ModulaSosCodici WHERE Eseguito = 0);
UPDATE ModulaGiacenze SET Ca = (SELECT CaNew FROM ModulaSosCodici s WHERE s.Eseguito = 0 AND s.CaOld = ModulaGiacenze.Ca)
WHERE Ca IN (SELECT CaOld FROM ModulaSosCodici WHERE Eseguito = 0);
UPDATE ModulaSosCodici SET Eseguito = 1 WHERE Eseguito = 0;
