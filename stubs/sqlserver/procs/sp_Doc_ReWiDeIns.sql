-- 012 GoPlusService (ReWiDe): one row of a registry document @DocRwdId: the first row
-- (@DocStart) makes the header (causal @CodCauPlus, number and date of the registry), every row a
-- document row for item @CodProdotto, quantity @QtMaga; the last (@DocEnd) confirms it.
INSERT INTO DocTes (TpDoc, Anno, JSeqDoc, YDoc, DDoc, JCauMaga, DocRwdId, Note)
SELECT 'RWD', @Anno, 'RWD', @NumDoc, @DataDoc, IFNULL(@CodCauPlus, ''), @DocRwdId, IFNULL(@CodOperazione, '') || ' ' || IFNULL(@NumGiustificativo, '')
WHERE @DocStart AND NOT EXISTS (SELECT 1 FROM DocTes WHERE DocRwdId = @DocRwdId);
INSERT INTO DocRig (DocId, Riga, CaId, Ca, Um, Qt, YLotto, JCauMaga)
SELECT DocTes.DocId, @RigaRwd, IFNULL((SELECT CaId FROM Articoli WHERE Ca = @CodProdotto), 0), @CodProdotto, @UmMaga, @QtMaga, IFNULL(@Lotto, ''), DocTes.JCauMaga
FROM DocTes WHERE DocTes.DocRwdId = @DocRwdId;
UPDATE DocTes SET Confermato = 1 WHERE DocRwdId = @DocRwdId AND @DocEnd;
