-- sp_FattureTx_Imp @TpFat, @YFat, @DFat, @TotFattura, @CodUfficioPA, @Firmato, @StatoTxImportTx, @JContoTx, @Iso, @PartitaIva, @CodFiscale, @RagSoc, @RagSup, @Nome, @Cognome, @Indirizzo, @Cap, @Citta, @Provincia, @Nazione, @FatturaId OUTPUT, @NomeFlusso OUTPUT, @FatturaTx OUTPUT:
-- records an invoice to send imported from a file and names its flow (country and transmitter
-- code, "_", the id in 5 digits). FatturaId 0: the invoice (number, date, kind) is there already.
-- With @StatoTxImportTx the invoice counts as already sent (FatturaTx 1, taken by SdI, 8); otherwise
-- it is ready to send (4), signed (5) when the file was.
INSERT INTO FattureTx (TpFat, YFat, DFat, TotFattura, CodUfficioPA, JConto, Iso, PartitaIva, CodFiscale, RagSoc, RagSup,
    Nome, Cognome, Indirizzo, Cap, Citta, Provincia, Nazione, TpFirma, Firmato, Stato, NomeFlusso)
SELECT @TpFat, @YFat, @DFat, @TotFattura, IFNULL(@CodUfficioPA, ''), @JContoTx, IFNULL(@Iso, ''), IFNULL(@PartitaIva, ''),
    IFNULL(@CodFiscale, ''), IFNULL(@RagSoc, ''), IFNULL(@RagSup, ''), IFNULL(@Nome, ''), IFNULL(@Cognome, ''),
    IFNULL(@Indirizzo, ''), IFNULL(@Cap, ''), IFNULL(@Citta, ''), IFNULL(@Provincia, ''), IFNULL(@Nazione, ''),
    CASE WHEN @Firmato THEN 'M' ELSE 'N' END, CASE WHEN @Firmato THEN 1 ELSE 0 END,
    CASE WHEN @StatoTxImportTx THEN 8 WHEN @Firmato THEN 5 ELSE 4 END, '#'
WHERE NOT EXISTS (SELECT 1 FROM FattureTx WHERE YFat = @YFat AND DFat = @DFat AND TpFat = @TpFat);
SELECT IFNULL((SELECT FatturaId FROM FattureTx WHERE NomeFlusso = '#'), 0) AS "@FatturaId",
       IFNULL((SELECT (SELECT PaeseTrasmittente || CodTrasmittente FROM ParamFat LIMIT 1) || '_' || printf('%05d', FatturaId)
               FROM FattureTx WHERE NomeFlusso = '#'), '') AS "@NomeFlusso",
       CASE WHEN @StatoTxImportTx THEN 1 ELSE 0 END AS "@FatturaTx";
UPDATE FattureTx SET NomeFlusso = (SELECT PaeseTrasmittente || CodTrasmittente FROM ParamFat LIMIT 1) || '_' || printf('%05d', FatturaId)
WHERE NomeFlusso = '#';
