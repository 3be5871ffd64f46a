-- sp_FattureRx_Imp @TpFat, @YFat, @DFat, @TotFattura, @CodDestinatario, @NomeFile, @NomeFileXml, @Firmato, @Iso, @PartitaIva, @CodFiscale, @RagSoc, @RagSup, @Indirizzo, @Cap, @Citta, @Provincia, @Nazione, @FatturaId OUTPUT:
-- records one invoice body imported from a file of the import folder.
INSERT INTO FattureRx (TpFat, YFat, DFat, TotFattura, CodDestinatario, NomeFile, NomeFileXml, Firmato, Iso, PartitaIva,
    CodFiscale, RagSoc, RagSup, Indirizzo, Cap, Citta, Provincia, Nazione)
VALUES (IFNULL(@TpFat, ''), IFNULL(@YFat, ''), @DFat, @TotFattura, IFNULL(@CodDestinatario, ''), IFNULL(@NomeFile, ''),
    IFNULL(@NomeFileXml, ''), CASE WHEN @Firmato THEN 1 ELSE 0 END, IFNULL(@Iso, ''), IFNULL(@PartitaIva, ''),
    IFNULL(@CodFiscale, ''), IFNULL(@RagSoc, ''), IFNULL(@RagSup, ''), IFNULL(@Indirizzo, ''), IFNULL(@Cap, ''),
    IFNULL(@Citta, ''), IFNULL(@Provincia, ''), IFNULL(@Nazione, ''));
SELECT last_insert_rowid() AS "@FatturaId";
