-- sp_FattureRxNdt_Ins @FatturaId, @IdentificativoSdI, @NomeFile, @DRicezione, @TRicezione: a deadline notice of a received invoice.
INSERT INTO FattureRxNdt (FatturaId, IdentificativoSdI, NomeFile, DRicezione, TRicezione)
VALUES (@FatturaId, IFNULL(@IdentificativoSdI, ''), IFNULL(@NomeFile, ''), @DRicezione, @TRicezione);
