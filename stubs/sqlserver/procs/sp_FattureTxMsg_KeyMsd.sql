-- sp_FattureTxMsg_KeyMsd @TpMsg: the messages of kind @TpMsg not mailed yet, with their invoice.
SELECT m.FatturaId, m.TpMsg, m.NomeFile, m.DesMsg, t.YFat, t.DFat
FROM FattureTxMsg m JOIN FattureTx t ON t.FatturaId = m.FatturaId
WHERE m.TpMsg = @TpMsg AND m.MailMsg = 0
ORDER BY m.MsgId;
