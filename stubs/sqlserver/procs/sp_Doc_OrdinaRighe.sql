-- 013 PlusCE: numbers the rows (Riga) of document @DocId in depot and item order (@TpOrdina 2) or in item order.
UPDATE DocRig SET Riga = (SELECT COUNT(*) FROM DocRig r WHERE r.DocId = DocRig.DocId
    AND CASE WHEN @TpOrdina = '2' THEN r.JDep ELSE '' END || r.Ca || printf('%09d', r.RigaId)
     <= CASE WHEN @TpOrdina = '2' THEN DocRig.JDep ELSE '' END || DocRig.Ca || printf('%09d', DocRig.RigaId))
WHERE DocId = @DocId;
