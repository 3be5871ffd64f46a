-- 013 PlusCE: selects (@Sel 1) or unselects order @DocId for terminal @HostId (@TpOp kept for the caller).
UPDATE WinCeDocSel SET Sel = @Sel WHERE HostId = @HostId AND DocId = @DocId;
