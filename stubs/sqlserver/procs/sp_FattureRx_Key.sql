-- sp_FattureRx_Key @Top, @NumKey: the received invoices step @NumKey (GoPlusServiceFatSdi.eFatSdiKeyRx)
-- PARAMS: @Top, @NumKey
-- works on: 1 an answer entered and not sent (Stato 0), 2 not mailed yet, 3 with a deadline
-- notice not mailed yet (its receipt date and time). The first only when @Top.
SELECT r.FatturaId, r.FatturaIdSrv, r.TpFat, r.YFat, r.DFat, r.TotFattura, r.CodDestinatario, r.IdentificativoSdI, r.NomeFile, r.NomeFileXml, r.NomeFileMetadati, r.Risposta, r.Esito, r.DEsito, r.TEsito, r.Firmato, r.Zippato, r.Iso, r.PartitaIva, r.CodFiscale, r.RagSoc, r.RagSup, r.Indirizzo, r.Cap, r.Citta, r.Provincia, r.Nazione, r.Stato, r.MailMsg,
       CASE WHEN @NumKey = 3 THEN n.DRicezione ELSE r.DRicezione END AS DRicezione,
       CASE WHEN @NumKey = 3 THEN n.TRicezione ELSE r.TRicezione END AS TRicezione
FROM FattureRx r
LEFT JOIN FattureRxNdt n ON n.FatturaId = r.FatturaId AND @NumKey = 3 AND n.MailMsg = 0
WHERE (@NumKey = 1 AND r.Risposta <> '' AND r.Stato = 0)
   OR (@NumKey = 2 AND r.MailMsg = 0)
   OR (@NumKey = 3 AND n.NdtId IS NOT NULL)
ORDER BY r.FatturaId
LIMIT CASE WHEN @Top THEN 1 ELSE -1 END;
