-- 007 GoPlusCertificati: adds an attachment (file path in Url) to document @DocTp/@DocId.
INSERT INTO DocAll (DocTp, DocId, TpAll, Note, Url) VALUES (@DocTp, @DocId, @TpAll, @Note, @Url);
