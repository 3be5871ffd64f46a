-- sp_FattureRxAll_Ins @FatturaId, @NomeAll, @DesAll, @NomeFile: one attachment of an invoice (file saved beside it).
INSERT INTO FattureRxAll (FatturaId, NomeAll, DesAll, NomeFile) VALUES (@FatturaId, @NomeAll, IFNULL(@DesAll, ''), @NomeFile);
