-- 012 GoPlusService: drops the errors gathered for host @HostId.
DELETE FROM CheckErrors WHERE HostId = @HostId;
