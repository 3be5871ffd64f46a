-- 013 PlusCE: cancels document @DocId (header and rows) when it is not invoiced; @Annullato 1 when done.
DELETE FROM DocRig WHERE DocId = @DocId AND (SELECT StFat FROM DocTes WHERE DocId = @DocId) = 0;
DELETE FROM DocTes WHERE DocId = @DocId AND StFat = 0;
SELECT NOT EXISTS (SELECT 1 FROM DocTes WHERE DocId = @DocId) AS "@Annullato";
