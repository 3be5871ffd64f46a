-- 012 GoPlusService (Modula WMS): hands the locations not yet exported to the WMS.
UPDATE ModulaUbicazioni SET Esportata = 1 WHERE Esportata = 0 AND Importata = 0;
