-- 012 GoPlusService: lots in stock that expire within the item's GgPreScadenza days
-- (GgResiduo days left, negative once expired).
SELECT Esistenze.JDep, Articoli.Ca, Articoli.DesArt, IFNULL(TabDes.DesTab, '') AS DesMarca, Esistenze.YLotto,
       Lotti.DScadenza, Articoli.GgPreScadenza,
       CAST(julianday(GoDataToDate(Lotti.DScadenza)) - julianday(date('now', 'localtime')) AS INTEGER) AS GgResiduo,
       Esistenze.QtEsi,
       CASE WHEN Lotti.DScadenza < DateToGoData(date('now', 'localtime')) THEN 'Scaduto' ELSE 'In scadenza' END AS DesAllarme
FROM Esistenze
INNER JOIN Lotti ON Lotti.CaId = Esistenze.CaId AND Lotti.YLotto = Esistenze.YLotto
INNER JOIN Articoli ON Articoli.CaId = Esistenze.CaId
LEFT JOIN TabDes ON TabDes.TpTab = 'MAR' AND TabDes.JTab = Articoli.Marca
WHERE Esistenze.QtEsi > 0 AND Lotti.DScadenza <> 0
AND julianday(GoDataToDate(Lotti.DScadenza)) - julianday(date('now', 'localtime')) <= Articoli.GgPreScadenza
ORDER BY Lotti.DScadenza, Esistenze.JDep, Articoli.Ca;
