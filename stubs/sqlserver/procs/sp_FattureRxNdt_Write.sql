-- sp_FattureRxNdt_Write @FatturaId, @MailMsg: marks the deadline notices of a received invoice (1: mailed).
UPDATE FattureRxNdt SET MailMsg = @MailMsg WHERE FatturaId = @FatturaId;
