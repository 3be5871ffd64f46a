-- sp_FattureRx_Stato @FatturaId: works out the state of a received invoice: 2 with an outcome,
-- 1 with an answer (sent by then), else 0.
UPDATE FattureRx SET Stato = CASE WHEN Esito <> '' THEN 2 WHEN Risposta <> '' THEN 1 ELSE 0 END
WHERE FatturaId = @FatturaId;
