-- 013 PlusCE: links barcode @CaBarCode (kind @IdBarCode, unit @Um) to item @CaId and writes the item's carton quantities.
INSERT OR REPLACE INTO BarCode (CaBarCode, IdBarCode, CaId, Um, QtCartone)
SELECT @CaBarCode, COALESCE(@IdBarCode, ''), @CaId, COALESCE(@Um, ''), COALESCE(@QtCartone, 0) WHERE COALESCE(@CaBarCode, '') <> '';
UPDATE Articoli SET QtCartone = COALESCE(@QtCartone, 0), QtCartoneAcq = COALESCE(@QtCartoneAcq, 0), QtCartoneVen = COALESCE(@QtCartoneVen, 0)
WHERE CaId = @CaId;
