-- 012 GoPlusService (ReWiDe stock check): this system's stock of the depots known to the registry
-- (with an ICQRF code), one row per depot and item, for run @HostId.
DELETE FROM GiacenzeReWiDe WHERE HostId = RTRIM(@HostId);
INSERT INTO GiacenzeReWiDe (HostId, CodICQRF, JDep, DesDep, Ca, DesArt, Um, QtEsiPlus)
SELECT RTRIM(@HostId), Depositi.CodICQRF, Depositi.JTab, Depositi.DesTab, Articoli.Ca, IFNULL(Articoli.DesArt, ''), Articoli.Um, SUM(Esistenze.QtEsi)
FROM Esistenze INNER JOIN Depositi ON Depositi.JTab = Esistenze.JDep INNER JOIN Articoli ON Articoli.CaId = Esistenze.CaId
WHERE Depositi.CodICQRF <> '' AND Articoli.ReWiDeNo = 0
GROUP BY Depositi.CodICQRF, Depositi.JTab, Depositi.DesTab, Articoli.Ca, Articoli.DesArt, Articoli.Um;
