-- 013 PlusCE: the totals of document @DocId.
SELECT (SELECT COALESCE(SUM(Qt), 0) FROM DocRig WHERE DocId = @DocId) AS "@TotQt",
       (SELECT COALESCE(SUM(ATotale), 0) FROM DocRig WHERE DocId = @DocId) AS "@TotImporto",
       (SELECT COUNT(*) FROM DocRig WHERE DocId = @DocId) AS "@TotRighe",
       COALESCE((SELECT Colli FROM DocTes WHERE DocId = @DocId), 0) AS "@TotColli",
       (SELECT COALESCE(SUM(PesoLordo * Qt), 0) FROM DocRig WHERE DocId = @DocId) AS "@TotPesoLordo",
       (SELECT COALESCE(SUM(PesoNetto * Qt), 0) FROM DocRig WHERE DocId = @DocId) AS "@TotPesoNetto";
