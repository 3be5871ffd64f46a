-- 012 GoPlusService: today's negative stocks, by depot, item and lot.
SELECT Esistenze.JDep, IFNULL(Depositi.DesDep, '') AS DesDep, Articoli.Ca, Articoli.DesArt, Articoli.Um AS UM, Esistenze.YLotto,
       IFNULL(Lotti.DScadenza, 0) AS DScadenza, DateToGoData(date('now', 'localtime')) AS DDoc, Esistenze.QtEsi, '' AS Note
FROM Esistenze
INNER JOIN Articoli ON Articoli.CaId = Esistenze.CaId
LEFT JOIN Depositi ON Depositi.JDep = Esistenze.JDep
LEFT JOIN Lotti ON Lotti.CaId = Esistenze.CaId AND Lotti.YLotto = Esistenze.YLotto
WHERE Esistenze.QtEsi < 0
ORDER BY Esistenze.JDep, Articoli.Ca, Esistenze.YLotto;
