-- 012 GoPlusService: the errors gathered for host @HostId.
-- PARAMS: @HostId
SELECT DesErrore FROM CheckErrors WHERE HostId = @HostId ORDER BY rowid;
