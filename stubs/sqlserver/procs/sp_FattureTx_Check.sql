-- 012 GoPlusService: the electronic invoices that need attention: sales invoices not yet
-- handed to the e-invoicing exchange (no FattureTx row) and those whose last outcome is an error
-- (Stato < 0).
SELECT 'Fattura ' || DocTes.AnnoFat || '/' || DocTes.JSeqFat || '/' || DocTes.YFat AS DesOggetto, 'Fattura non trasmessa' AS DesErrore
FROM DocTes
WHERE DocTes.TpConto = 'C' AND DocTes.YFat <> 0 AND NOT EXISTS (SELECT 1 FROM FattureTx WHERE FattureTx.DocId = DocTes.DocId)
UNION ALL
SELECT 'Fattura ' || FattureTx.AnnoFat || '/' || FattureTx.JSeqFat || '/' || FattureTx.YFat, 'Fattura scartata (stato ' || FattureTx.Stato || ')'
FROM FattureTx WHERE FattureTx.Stato < 0;
