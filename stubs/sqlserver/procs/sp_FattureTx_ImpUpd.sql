-- sp_FattureTx_ImpUpd @FatturaId, @NomeFlusso, @NomeFile: the file an imported invoice was saved as.
UPDATE FattureTx SET NomeFlusso = @NomeFlusso, NomeFile = @NomeFile WHERE FatturaId = @FatturaId;
