-- 012 GoPlusService (J12.19): the errors gathered for host @HostId.
-- PARAMS: @HostId
SELECT DesErrore FROM CheckErrors WHERE HostId = @HostId ORDER BY rowid;
