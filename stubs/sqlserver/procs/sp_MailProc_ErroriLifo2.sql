-- 012 GoPlusService: items whose stock (ArticoliContGen) differs from their LIFO/FIFO
-- stock on the last valuation day (LifoEsistenze).
SELECT Articoli.Ca, Articoli.DesArt, Articoli.Um, LifoEsistenze.DEsi,
       IFNULL((SELECT SUM(QtEsi) FROM ArticoliContGen WHERE ArticoliContGen.CaId = LifoEsistenze.CaId), 0) AS "QtMaga [DECIMAL]",
       LifoEsistenze.QtLifo
FROM LifoEsistenze
INNER JOIN Articoli ON Articoli.CaId = LifoEsistenze.CaId
WHERE LifoEsistenze.DEsi = (SELECT MAX(L.DEsi) FROM LifoEsistenze AS L WHERE L.CaId = LifoEsistenze.CaId)
AND LifoEsistenze.QtLifo <> IFNULL((SELECT SUM(QtEsi) FROM ArticoliContGen WHERE ArticoliContGen.CaId = LifoEsistenze.CaId), 0)
ORDER BY Articoli.Ca;
