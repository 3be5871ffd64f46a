-- sp_FattureRx_Ins @FatturaIdSrv, @TpFat, @YFat, @DFat, @TotFattura, @CodDestinatario, @IdentificativoSdI, @NomeFile, @NomeFileXml, @NomeFileMetadati, @DRicezione, @TRicezione, @Risposta, @Esito, @DEsito, @TEsito, @Firmato, @Zippato, @Iso, @PartitaIva, @CodFiscale, @RagSoc, @RagSup, @Indirizzo, @Cap, @Citta, @Provincia, @Nazione, @FatturaId OUTPUT:
-- records one invoice body received from the SdI service.
INSERT INTO FattureRx (FatturaIdSrv, TpFat, YFat, DFat, TotFattura, CodDestinatario, IdentificativoSdI, NomeFile, NomeFileXml,
    NomeFileMetadati, DRicezione, TRicezione, Risposta, Esito, DEsito, TEsito, Firmato, Zippato, Iso, PartitaIva, CodFiscale,
    RagSoc, RagSup, Indirizzo, Cap, Citta, Provincia, Nazione)
VALUES (@FatturaIdSrv, IFNULL(@TpFat, ''), IFNULL(@YFat, ''), @DFat, @TotFattura, IFNULL(@CodDestinatario, ''),
    IFNULL(@IdentificativoSdI, ''), IFNULL(@NomeFile, ''), IFNULL(@NomeFileXml, ''), IFNULL(@NomeFileMetadati, ''),
    IFNULL(@DRicezione, 0), IFNULL(@TRicezione, 0), IFNULL(@Risposta, ''), IFNULL(@Esito, ''), IFNULL(@DEsito, 0),
    IFNULL(@TEsito, 0), IFNULL(@Firmato, 0), IFNULL(@Zippato, 0), IFNULL(@Iso, ''), IFNULL(@PartitaIva, ''),
    IFNULL(@CodFiscale, ''), IFNULL(@RagSoc, ''), IFNULL(@RagSup, ''), IFNULL(@Indirizzo, ''), IFNULL(@Cap, ''),
    IFNULL(@Citta, ''), IFNULL(@Provincia, ''), IFNULL(@Nazione, ''));
SELECT last_insert_rowid() AS "@FatturaId";
