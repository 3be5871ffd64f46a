-- 013 PlusCE: whether document @DocId has rows, and whether the order @DocRifId (or the orders terminal @HostId selected) has rows still to fulfil.
SELECT EXISTS (SELECT 1 FROM DocRig WHERE DocId = @DocId) AS "@ExistsDoc",
       EXISTS (SELECT 1 FROM DocRig WHERE Evaso = 'N' AND (DocId = @DocRifId OR DocId IN (SELECT DocId FROM WinCeDocSel WHERE HostId = @HostId AND Sel = 1))) AS "@ExistsOrd";
