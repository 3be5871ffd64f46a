-- 012 GoPlusService: items whose stock in a depot is below their minimum stock, with
-- what is available (stock + ordered - committed). @Riga is the plan row that sends the mail.
-- PARAMS: @Riga
SELECT ArticoliContGen.JDep, IFNULL(Depositi.DesDep, '') AS DesDep, Articoli.Ca, Articoli.DesArt, Articoli.Um AS UM,
       Articoli.ScortaMin, Articoli.ScortaSic, Articoli.ScortaMax, ArticoliContGen.QtEsi,
       ArticoliContGen.QtEsi + ArticoliContGen.QtOrd - ArticoliContGen.QtImp AS "QtDisp [DECIMAL]"
FROM ArticoliContGen
INNER JOIN Articoli ON Articoli.CaId = ArticoliContGen.CaId
LEFT JOIN Depositi ON Depositi.JDep = ArticoliContGen.JDep
WHERE Articoli.ScortaMin <> 0 AND ArticoliContGen.QtEsi < Articoli.ScortaMin
ORDER BY ArticoliContGen.JDep, Articoli.Ca;
