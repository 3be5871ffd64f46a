-- sp_FattureRx_Write @FatturaId, @FatturaIdSrv, @Stato, @Esito, @DEsito, @TEsito, @MailMsg: writes a received invoice;
-- -1 and '' leave a column as it is.
UPDATE FattureRx SET
    FatturaIdSrv = CASE WHEN @FatturaIdSrv = -1 THEN FatturaIdSrv ELSE @FatturaIdSrv END,
    Stato = CASE WHEN @Stato = -1 THEN Stato ELSE @Stato END,
    Esito = CASE WHEN IFNULL(@Esito, '') = '' THEN Esito ELSE @Esito END,
    DEsito = CASE WHEN @DEsito = -1 THEN DEsito ELSE @DEsito END,
    TEsito = CASE WHEN @TEsito = -1 THEN TEsito ELSE @TEsito END,
    MailMsg = CASE WHEN @MailMsg = -1 THEN MailMsg ELSE @MailMsg END
WHERE FatturaId = @FatturaId;
