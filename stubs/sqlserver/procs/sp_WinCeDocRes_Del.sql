-- 013 PlusCE: shows again the residual rows terminal @HostId had hidden.
DELETE FROM WinCeDocRes WHERE HostId = @HostId;
