-- 013 PlusCE: the rows of document @DocId (@Evaso S/N filters on fulfilled rows), newest first when @OrderDesc.
SELECT RigaId, Ca, DesArt, Um, TpLotto, YLotto, DScadenza, Qt, PzNetto, ATotale FROM DocRig
WHERE DocId = @DocId AND (COALESCE(@Evaso, '') = '' OR Evaso = @Evaso)
ORDER BY CASE WHEN @OrderDesc THEN -RigaId ELSE RigaId END;
