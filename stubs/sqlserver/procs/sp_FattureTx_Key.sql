-- sp_FattureTx_Key @Top, @NumKey: the invoices to send that step @NumKey (GoPlusServiceFatSdi.eFatSdiKeyTx)
-- PARAMS: @Top, @NumKey
-- works on, the first only when @Top; with the customer's e-invoicing settings and, for the mail
-- keys, the message each row stands for. Stato: 0 to process, 1 PDF to print, 2 PDF printed,
-- 3 to sign, 4 ready, 5 signed, 6 sent, 7 sent by PEC, 8 taken by SdI, 9 send error,
-- 10 delivered, 11 not delivered, 12 rejected, 13 customer outcome, 14 deadline passed.
SELECT t.FatturaId, t.FatturaIdSrv, t.FatturaIdZip, t.DocId, t.TpConto, t.JConto, t.AnnoFat, t.JSeqFat, t.TpFat, t.YFat, t.DFat, t.TotFattura, t.TpAmbiente, t.TpFirma, t.TpInvio, t.Stato, t.NomeFlusso, t.NomeFileSrv, t.FileLen, t.Firmato, t.Zippato, t.NoInvio, t.IdentificativoSdI, t.DRicezione, t.TRicezione, t.Errore, t.Esito, t.GeneraPdf, t.NEventoNext, t.DEventoNext, t.MailCmc, t.MailCli, t.MailExt,
       CASE WHEN @NumKey = 14 THEN m.NomeFile ELSE t.NomeFile END AS NomeFile,
       IFNULL(s.FileFrsFatPA, '') AS FileFrsFatPA,
       IFNULL(c.TpAllegatoXmlPA, 'N') AS TpAllegatoXmlPA, IFNULL(c.MailToPA, '') AS MailToPA,
       IFNULL(c.TpMailAttachPA, '') AS TpMailAttachPA, IFNULL(c.MailToMcPA, '') AS MailToMcPA,
       IFNULL(c.RagSoc, t.RagSoc) AS RagSoc,
       m.TpMsg, m.DesMsg, m.DMsg, m.TMsg,
       CASE m.TpMsg WHEN 'RC' THEN 'Ricevuta di consegna' WHEN 'NS' THEN 'Notifica di scarto'
            WHEN 'MC' THEN 'Mancata consegna' WHEN 'NE' THEN 'Notifica di esito'
            WHEN 'DT' THEN 'Decorrenza termini' WHEN 'AT' THEN 'Attestazione di trasmissione'
            ELSE m.TpMsg END AS DesTpMsg
FROM FattureTx t
LEFT JOIN DocTes d ON d.DocId = t.DocId
LEFT JOIN Sequenze s ON s.TpSeq = d.TpDoc AND s.JSeq = d.JSeqDoc
LEFT JOIN CliFor c ON c.TpConto = t.TpConto AND c.JConto = t.JConto
LEFT JOIN FattureTxMsg m ON m.FatturaId = t.FatturaId
     AND ((@NumKey IN (11, 12) AND m.MailMsg = 0) OR (@NumKey = 14 AND m.TpMsg = 'MC'))
WHERE (@NumKey = 1 AND t.Stato = 1)
   OR (@NumKey = 2 AND t.Stato = 2)
   OR (@NumKey = 3 AND t.Stato = 3 AND t.TpFirma = 'M')
   OR (@NumKey = 4 AND t.Stato = 3 AND t.TpFirma = 'A')
   OR (@NumKey = 5 AND t.Stato IN (4, 5) AND t.NoInvio = 0 AND t.Zippato = 0 AND t.FileLen = 0)
   OR (@NumKey = 6 AND t.Stato IN (4, 5) AND t.NoInvio = 0 AND t.FileLen = 0)
   OR (@NumKey = 7 AND t.Stato IN (4, 5) AND t.NoInvio = 0 AND t.FileLen > 0 AND t.TpInvio <> 'P')
   OR (@NumKey = 8 AND t.Stato IN (4, 5) AND t.NoInvio = 0 AND t.FileLen > 0 AND t.TpInvio = 'P')
   OR (@NumKey = 9 AND t.Stato = 6)
   OR (@NumKey = 10 AND t.Stato IN (6, 8, 10, 11, 13))
   OR (@NumKey IN (11, 12) AND m.MsgId IS NOT NULL)
   OR (@NumKey = 13 AND t.Stato = 10 AND t.MailCli = 0 AND IFNULL(c.MailToPA, '') <> '')
   OR (@NumKey = 14 AND t.Stato = 11 AND t.MailCmc = 0 AND IFNULL(c.MailToMcPA, '') <> '' AND m.MsgId IS NOT NULL)
ORDER BY t.FatturaId, m.MsgId
LIMIT CASE WHEN @Top THEN 1 ELSE -1 END;
