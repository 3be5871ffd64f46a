-- 013 PlusCE: lists for terminal @HostId the open orders of account @TpConto/@JConto (selected: @DocId).
DELETE FROM WinCeDocSel WHERE HostId = @HostId;
INSERT INTO WinCeDocSel (HostId, DocId, Sel)
SELECT @HostId, DocId, DocId = @DocId FROM DocTes
WHERE TpDoc = (SELECT TpDocRif FROM WinCeTerminaliApp WHERE AppId = @AppId) AND Evaso = 'N'
  AND TpConto = @TpConto AND JConto = @JConto
  AND (COALESCE(@JRecapito, 0) = 0 OR JRecapito = @JRecapito);
