-- 013 PlusCE: residual rows of the order @DocOrdId (or of the orders selected by terminal @HostId) not hidden by the terminal.
SELECT r.RigaId, r.Ca, r.DesArt, r.Um, r.TpLotto, r.YLotto, r.DScadenza, r.Qt - r.QtEvaso AS "QtResiduo [DECIMAL]" FROM DocRig r
WHERE r.Evaso = 'N'
  AND (r.DocId = @DocOrdId OR r.DocId IN (SELECT DocId FROM WinCeDocSel WHERE HostId = @HostId AND Sel = 1))
  AND r.RigaId NOT IN (SELECT RigaId FROM WinCeDocRes WHERE HostId = @HostId)
ORDER BY r.RigaId;
