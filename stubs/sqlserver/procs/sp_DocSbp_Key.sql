-- 012 GoPlusService (background print): the queue in order, each row with its document's year,
-- sequence and number.
SELECT DocSbp.SpoolId, DocSbp.DocId, DocSbp.TpDoc, DocSbp.StDocAuto, DocSbp.PrinterName, DocSbp.FileFrs, DocSbp.PrefFile,
       IFNULL(DocTes.Anno, 0) AS Anno, IFNULL(DocTes.JSeqDoc, '') AS JSeqDoc, IFNULL(DocTes.YDoc, 0) AS YDoc,
       DocSbp.MailFrom, DocSbp.MailTo, DocSbp.MailCc, DocSbp.MailCcn, DocSbp.MailObj, DocSbp.MailMsg
FROM DocSbp LEFT JOIN DocTes ON DocTes.DocId = DocSbp.DocId
WHERE DocSbp.Errore = 0
ORDER BY DocSbp.SpoolId;
