-- sp_FattureTx_Write @FatturaId, @FatturaIdSrv, @FatturaIdZip, @TpFirma, @TpInvio, @Stato, @NomeFlusso, @NomeFile, @NomeFileSrv, @FileLen, @Firmato, @Zippato, @NoInvio, @IdentificativoSdI, @DRicezione, @TRicezione, @Errore, @Esito, @GeneraPdf, @EventoNext, @MailCmc, @MailCli, @MailExt:
-- writes an invoice to send; -1 and '' leave a column as it is. EventoNext 1 schedules one more
-- try (counted in NEventoNext, dated in DEventoNext), 0 clears them.
UPDATE FattureTx SET
    FatturaIdSrv = CASE WHEN @FatturaIdSrv = -1 THEN FatturaIdSrv ELSE @FatturaIdSrv END,
    FatturaIdZip = CASE WHEN @FatturaIdZip = -1 THEN FatturaIdZip ELSE @FatturaIdZip END,
    TpFirma = CASE WHEN IFNULL(@TpFirma, '') = '' THEN TpFirma ELSE @TpFirma END,
    TpInvio = CASE WHEN IFNULL(@TpInvio, '') = '' THEN TpInvio ELSE @TpInvio END,
    Stato = CASE WHEN @Stato = -1 THEN Stato ELSE @Stato END,
    NomeFlusso = CASE WHEN IFNULL(@NomeFlusso, '') = '' THEN NomeFlusso ELSE @NomeFlusso END,
    NomeFile = CASE WHEN IFNULL(@NomeFile, '') = '' THEN NomeFile ELSE @NomeFile END,
    NomeFileSrv = CASE WHEN IFNULL(@NomeFileSrv, '') = '' THEN NomeFileSrv ELSE @NomeFileSrv END,
    FileLen = CASE WHEN @FileLen = -1 THEN FileLen ELSE @FileLen END,
    Firmato = CASE WHEN @Firmato = -1 THEN Firmato ELSE @Firmato END,
    Zippato = CASE WHEN @Zippato = -1 THEN Zippato ELSE @Zippato END,
    NoInvio = CASE WHEN @NoInvio = -1 THEN NoInvio ELSE @NoInvio END,
    IdentificativoSdI = CASE WHEN IFNULL(@IdentificativoSdI, '') = '' THEN IdentificativoSdI ELSE @IdentificativoSdI END,
    DRicezione = CASE WHEN @DRicezione = -1 THEN DRicezione ELSE @DRicezione END,
    TRicezione = CASE WHEN @TRicezione = -1 THEN TRicezione ELSE @TRicezione END,
    Errore = CASE WHEN IFNULL(@Errore, '') = '' THEN Errore ELSE @Errore END,
    Esito = CASE WHEN IFNULL(@Esito, '') = '' THEN Esito ELSE @Esito END,
    GeneraPdf = CASE WHEN @GeneraPdf = -1 THEN GeneraPdf ELSE @GeneraPdf END,
    NEventoNext = CASE @EventoNext WHEN 1 THEN NEventoNext + 1 WHEN 0 THEN 0 ELSE NEventoNext END,
    DEventoNext = CASE @EventoNext WHEN 1 THEN CAST(strftime('%Y%m%d', 'now', 'localtime') AS INTEGER) WHEN 0 THEN 0 ELSE DEventoNext END,
    MailCmc = CASE WHEN @MailCmc = -1 THEN MailCmc ELSE @MailCmc END,
    MailCli = CASE WHEN @MailCli = -1 THEN MailCli ELSE @MailCli END,
    MailExt = CASE WHEN @MailExt = -1 THEN MailExt ELSE @MailExt END
WHERE FatturaId = @FatturaId;
