-- 012 GoPlusService (ReWiDe): the registry's number and time stamp of transport document @DocPlusId.
INSERT INTO DocTesExt (DocId) SELECT @DocPlusId WHERE NOT EXISTS (SELECT 1 FROM DocTesExt WHERE DocId = @DocPlusId);
UPDATE DocTesExt SET NumMvv = @NumMvv, MarcaTemp = @MarcaTemp WHERE DocId = @DocPlusId;
