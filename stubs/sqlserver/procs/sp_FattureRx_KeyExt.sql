-- sp_FattureRx_KeyExt @FatturaId, @FatturaIdSrv, @CodTrasmittente: one received invoice, by its id or the SdI service's.
SELECT * FROM FattureRx
WHERE (@FatturaId <> 0 AND FatturaId = @FatturaId)
   OR (@FatturaId = 0 AND @FatturaIdSrv <> 0 AND FatturaIdSrv = @FatturaIdSrv)
LIMIT 1;
