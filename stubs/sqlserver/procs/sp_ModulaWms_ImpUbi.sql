-- 012 GoPlusService (Modula WMS): takes the locations the WMS wrote (Importata 0 and not ours).
UPDATE ModulaUbicazioni SET Importata = 1 WHERE Importata = 0 AND Esportata = 0;
