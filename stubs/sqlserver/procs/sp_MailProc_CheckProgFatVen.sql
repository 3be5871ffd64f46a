-- 012 GoPlusService: the numbers missing in the sequences of the sales invoices
-- (documents of a customer with an invoice number), up to the last number of each sequence.
WITH RECURSIVE Seq(AnnoFat, JSeqFat, YFat, YMax) AS (
    SELECT AnnoFat, JSeqFat, 1, MAX(YFat) FROM DocTes WHERE TpConto = 'C' AND YFat <> 0 GROUP BY AnnoFat, JSeqFat
    UNION ALL SELECT AnnoFat, JSeqFat, YFat + 1, YMax FROM Seq WHERE YFat < YMax)
SELECT AnnoFat, JSeqFat, YFat FROM Seq
WHERE NOT EXISTS (SELECT 1 FROM DocTes WHERE DocTes.TpConto = 'C' AND DocTes.AnnoFat = Seq.AnnoFat AND DocTes.JSeqFat = Seq.JSeqFat AND DocTes.YFat = Seq.YFat)
ORDER BY AnnoFat, JSeqFat, YFat;
