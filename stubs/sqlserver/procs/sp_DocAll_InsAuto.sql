-- 012 GoPlusService: links auto-imported file @NomeFile (attachment type @TpAll, kept at @Url) to
-- the document whose number YDoc is the file name without extension (latest year first);
-- @DocId = that document, 0 when none matches (nothing is written).
SELECT IFNULL((SELECT DocId FROM DocTes WHERE YDoc = substr(@NomeFile, 1, instr(@NomeFile || '.', '.') - 1) ORDER BY Anno DESC, DocId DESC LIMIT 1), 0) AS "@DocId";
INSERT INTO DocAll (DocTp, DocId, TpAll, Note, Url)
SELECT 'DOC', DocId, @TpAll, @NomeFile, @Url FROM DocTes
WHERE DocId = (SELECT DocId FROM DocTes WHERE YDoc = substr(@NomeFile, 1, instr(@NomeFile || '.', '.') - 1) ORDER BY Anno DESC, DocId DESC LIMIT 1);
