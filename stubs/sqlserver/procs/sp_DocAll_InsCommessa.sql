-- 012 GoPlusService (cutting jobs): adds file @Url (name @Note) as attachment @TpAll of the
-- production order @AnnoCommessa/@JSeqCommessa/@YCommessa/@YSubCommessa/@YDetCommessa.
INSERT INTO DocAll (DocTp, DocId, TpAll, Note, Url)
SELECT 'COM', CommessaId, @TpAll, @Note, @Url
FROM   Commesse
WHERE  AnnoCommessa = @AnnoCommessa AND JSeqCommessa = @JSeqCommessa AND YCommessa = @YCommessa
AND    YSubCommessa = @YSubCommessa AND YDetCommessa = @YDetCommessa;
