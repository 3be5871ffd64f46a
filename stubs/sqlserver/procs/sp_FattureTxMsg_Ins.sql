-- sp_FattureTxMsg_Ins @FatturaId, @TpMsg, @IdentificativoSdI, @NomeFile, @NomeFileSrv, @DMsg, @TMsg, @DesMsg, @DRicezione, @TRicezione, @DConsegna, @TConsegna, @DDisposizione, @Esito:
-- stores a message the SdI sent about an invoice and moves the invoice on: RC delivered (10),
-- MC/AT not delivered (11), NS rejected (12), NE customer outcome (13), DT deadline passed (14).
INSERT INTO FattureTxMsg (FatturaId, TpMsg, IdentificativoSdI, NomeFile, NomeFileSrv, DMsg, TMsg, DesMsg,
    DRicezione, TRicezione, DConsegna, TConsegna, DDisposizione, Esito)
VALUES (@FatturaId, @TpMsg, IFNULL(@IdentificativoSdI, ''), IFNULL(@NomeFile, ''), IFNULL(@NomeFileSrv, ''),
    @DMsg, @TMsg, IFNULL(@DesMsg, ''), @DRicezione, @TRicezione, @DConsegna, @TConsegna, @DDisposizione, IFNULL(@Esito, ''));
UPDATE FattureTx SET
    Stato = CASE @TpMsg WHEN 'RC' THEN 10 WHEN 'MC' THEN 11 WHEN 'AT' THEN 11 WHEN 'NS' THEN 12
                        WHEN 'NE' THEN 13 WHEN 'DT' THEN 14 ELSE Stato END,
    Esito = CASE WHEN IFNULL(@Esito, '') = '' THEN Esito ELSE @Esito END
WHERE FatturaId = @FatturaId;
