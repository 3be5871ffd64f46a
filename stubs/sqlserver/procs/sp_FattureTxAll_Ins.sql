-- sp_FattureTxAll_Ins @FatturaId, @NomeAll, @DesAll, @NomeFile: one attachment of an invoice (file saved beside it).
INSERT INTO FattureTxAll (FatturaId, NomeAll, DesAll, NomeFile) VALUES (@FatturaId, @NomeAll, IFNULL(@DesAll, ''), @NomeFile);
