-- sp_FattureTx_KeyExt @FatturaId, @FatturaIdSrv, @CodTrasmittente, @NomeFlusso: one invoice to send,
-- by its id, the id the SdI service gave it, or its flow name (the first of them not 0/empty).
SELECT * FROM FattureTx
WHERE (@FatturaId <> 0 AND FatturaId = @FatturaId)
   OR (@FatturaId = 0 AND @FatturaIdSrv <> 0 AND FatturaIdSrv = @FatturaIdSrv)
   OR (@FatturaId = 0 AND @FatturaIdSrv = 0 AND IFNULL(@NomeFlusso, '') <> '' AND NomeFlusso = @NomeFlusso)
LIMIT 1;
