-- sp_FattureTx_KeyZip @FatturaIdZip: the other invoices packed in the zip that invoice @FatturaIdZip
-- opened (the caller has already handled that invoice itself).
SELECT * FROM FattureTx WHERE FatturaIdZip = @FatturaIdZip AND FatturaId <> @FatturaIdZip ORDER BY FatturaId;
