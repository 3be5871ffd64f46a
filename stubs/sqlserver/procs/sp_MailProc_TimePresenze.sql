-- 012 GoPlusService: the rows worked out for host @HostId, per employee.
-- PARAMS: @HostId
SELECT Dipendenti.DesTab AS DesDipendente, TimeElabora.TpReg, TimeElabora.TReg, TimeElabora.DesReg,
       '' AS NumCommessa, '' AS DesCommessa, '' AS TAttivita, '' AS TRilevato, '' AS TDichiarato, TimeElabora.TLavoro,
       '' AS TPausa, '' AS TViaggio, '' AS TStraordinario, '' AS TAssenza, '' AS DesAssenza, '' AS DAssenzaIni, '' AS DAssenzaFin,
       TimeElabora.MsgErrore
FROM TimeElabora
INNER JOIN Dipendenti ON Dipendenti.JTab = TimeElabora.JDipendente
WHERE TimeElabora.HostId = @HostId
ORDER BY Dipendenti.DesTab, TimeElabora.Ordine;
