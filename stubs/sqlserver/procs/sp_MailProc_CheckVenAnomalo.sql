-- 012 GoPlusService: today's sales lines (documents of a customer dated today) sold
-- below the item's average or last purchase price or its list price, with the margins in %.
SELECT CAST(DocTes.Anno AS TEXT) || '/' || DocTes.JSeqDoc || '/' || DocTes.YDoc AS YDocTxt, DocTes.DDoc, DocRig.Riga, DocTes.JConto,
       CASE WHEN DocTes.YFat <> 0 THEN DocTes.AnnoFat || '/' || DocTes.JSeqFat || '/' || DocTes.YFat ELSE '' END AS YFatTxt,
       IFNULL(TabDes.DesTab, '') AS DesMarca, Articoli.Ca, DocRig.DesArt, DocRig.Um, DocRig.Qt, DocRig.PzNetto, DocTes.JValuta,
       Articoli.PzMedAcq, Articoli.PzUltAcq, Articoli.PzListino,
       CASE WHEN DocRig.PzNetto <> 0 THEN ROUND((DocRig.PzNetto - Articoli.PzMedAcq) * 100.0 / DocRig.PzNetto, 2) ELSE 0 END AS "MarginePzMedAcq [DECIMAL]",
       CASE WHEN DocRig.PzNetto <> 0 THEN ROUND((DocRig.PzNetto - Articoli.PzUltAcq) * 100.0 / DocRig.PzNetto, 2) ELSE 0 END AS "MarginePzUltAcq [DECIMAL]",
       CASE WHEN DocRig.PzNetto <> 0 THEN ROUND((DocRig.PzNetto - Articoli.PzListino) * 100.0 / DocRig.PzNetto, 2) ELSE 0 END AS "MarginePzListino [DECIMAL]"
FROM DocRig
INNER JOIN DocTes ON DocTes.DocId = DocRig.DocId
INNER JOIN Articoli ON Articoli.CaId = DocRig.CaId
LEFT JOIN TabDes ON TabDes.TpTab = 'MAR' AND TabDes.JTab = Articoli.Marca
WHERE DocTes.TpConto = 'C' AND DocTes.DDoc = DateToGoData(date('now', 'localtime'))
AND (DocRig.PzNetto < Articoli.PzMedAcq OR DocRig.PzNetto < Articoli.PzUltAcq OR DocRig.PzNetto < Articoli.PzListino)
ORDER BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc, DocRig.Riga;
