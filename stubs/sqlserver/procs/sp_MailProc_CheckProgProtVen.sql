-- 012 GoPlusService: the numbers missing in the VAT register protocols of the sales
-- invoices, up to the last number of each protocol sequence.
WITH RECURSIVE Seq(AnnoProt, JSeqProt, YProt, YMax) AS (
    SELECT AnnoProt, JSeqProt, 1, MAX(YProt) FROM DocTes WHERE TpConto = 'C' AND YProt <> 0 GROUP BY AnnoProt, JSeqProt
    UNION ALL SELECT AnnoProt, JSeqProt, YProt + 1, YMax FROM Seq WHERE YProt < YMax)
SELECT AnnoProt, JSeqProt, YProt FROM Seq
WHERE NOT EXISTS (SELECT 1 FROM DocTes WHERE DocTes.TpConto = 'C' AND DocTes.AnnoProt = Seq.AnnoProt AND DocTes.JSeqProt = Seq.JSeqProt AND DocTes.YProt = Seq.YProt)
ORDER BY AnnoProt, JSeqProt, YProt;
