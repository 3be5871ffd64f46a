-- 012 GoPlusService (customs): the outcomes of environment @TpAmbiente not yet reported, then
-- marked as reported.
-- PARAMS: @TpAmbiente
SELECT CodFlusso, DesEsito, Errore FROM DoganeTes WHERE TpAmbiente = @TpAmbiente AND Stato = 2 AND Riportato = 0 ORDER BY FileId;
UPDATE DoganeTes SET Riportato = 1 WHERE TpAmbiente = @TpAmbiente AND Stato = 2 AND Riportato = 0;
