-- 012 GoPlusService: purchase lines (documents of a supplier, TpConto 'F') of an item at
-- a zero or negative price.
SELECT DocTes.YDocExt, DocTes.DDoc, Articoli.Ca, DocRig.DesArt, DocRig.Um, DocRig.Qt, DocRig.PzNetto, DocTes.JValuta
FROM DocRig
INNER JOIN DocTes ON DocTes.DocId = DocRig.DocId
INNER JOIN Articoli ON Articoli.CaId = DocRig.CaId
WHERE DocTes.TpConto = 'F' AND DocRig.CaId > 0 AND DocRig.PzNetto <= 0
ORDER BY DocTes.DDoc, DocTes.DocId, DocRig.Riga;
