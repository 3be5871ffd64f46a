-- 013 PlusCE: hides residual row @RigaId from terminal @HostId's list.
INSERT OR IGNORE INTO WinCeDocRes (HostId, RigaId) VALUES (@HostId, @RigaId);
