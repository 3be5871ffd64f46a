-- 012 GoPlusService (J12.19): drops the errors gathered for host @HostId.
DELETE FROM CheckErrors WHERE HostId = @HostId;
