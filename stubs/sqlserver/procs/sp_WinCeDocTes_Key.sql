-- 013 PlusCE: search window of documents @TpDoc/@JSeqDoc (of account @JConto when not 0) dated up to @DDoc (any date when 0); @SoloStDoc: only those not printed.
SELECT d.DocId, d.Anno, d.JSeqDoc, d.YDoc, d.DDoc, d.JConto, COALESCE(c.RagSoc, '') AS RagSoc
FROM DocTes d LEFT JOIN CliFor c ON c.TpConto = d.TpConto AND c.JConto = d.JConto
WHERE d.TpDoc = @TpDoc AND d.JSeqDoc = @JSeqDoc
  AND (COALESCE(@JConto, 0) = 0 OR d.JConto = @JConto)
  AND (COALESCE(@Evaso, '') = '' OR d.Evaso = @Evaso)
  AND (COALESCE(@DDoc, 0) = 0 OR d.DDoc <= @DDoc)
  AND (COALESCE(@SoloStDoc, 0) = 0 OR d.StDoc = 0)
  AND (COALESCE(@RigaZero, 0) = 1 OR EXISTS (SELECT 1 FROM DocRig r WHERE r.DocId = d.DocId))
ORDER BY CASE @KeyName WHEN 'JConto' THEN d.JConto ELSE 0 END, d.DDoc DESC, d.YDoc DESC;
