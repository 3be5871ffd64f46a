-- 012 GoPlusService (ReWiDe): the registry deleted document @DocRwdId: its copy here goes.
DELETE FROM DocRig WHERE DocId IN (SELECT DocId FROM DocTes WHERE DocRwdId = @DocRwdId);
DELETE FROM DocTes WHERE DocRwdId = @DocRwdId;
