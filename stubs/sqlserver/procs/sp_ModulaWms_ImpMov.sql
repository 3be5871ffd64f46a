-- 012 GoPlusService (Modula WMS): books the movements made in the WMS into the stock of depot
-- 'WMS' and marks them imported.
INSERT INTO Esistenze (JDep, CaId, QtEsi)
SELECT 'WMS', Articoli.CaId, 0 FROM ModulaImpMovimenti INNER JOIN Articoli ON Articoli.Ca = ModulaImpMovimenti.Ca
WHERE ModulaImpMovimenti.Importato = 0 AND NOT EXISTS (SELECT 1 FROM Esistenze WHERE JDep = 'WMS' AND CaId = Articoli.CaId)
GROUP BY Articoli.CaId;
UPDATE Esistenze SET QtEsi = QtEsi + (SELECT SUM(m.Qt) FROM ModulaImpMovimenti m INNER JOIN Articoli a ON a.Ca = m.Ca WHERE m.Importato = 0 AND a.CaId = Esistenze.CaId)
WHERE JDep = 'WMS' AND CaId IN (SELECT a.CaId FROM ModulaImpMovimenti m INNER JOIN Articoli a ON a.Ca = m.Ca WHERE m.Importato = 0);
UPDATE ModulaImpMovimenti SET Importato = 1 WHERE Importato = 0;
