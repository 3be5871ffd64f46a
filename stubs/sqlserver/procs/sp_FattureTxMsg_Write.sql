-- sp_FattureTxMsg_Write @FatturaId, @TpMsg, @MailMsg: marks the messages @TpMsg of an invoice (MailMsg 1: mailed).
UPDATE FattureTxMsg SET MailMsg = CASE WHEN @MailMsg = -1 THEN MailMsg ELSE @MailMsg END
WHERE FatturaId = @FatturaId AND TpMsg = @TpMsg;
