-- 013 PlusCE: forgets the order selection of terminal @HostId.
DELETE FROM WinCeDocSel WHERE HostId = @HostId;
