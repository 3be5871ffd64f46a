-- 012 GoPlusService: drops the rows worked out for host @HostId.
DELETE FROM TimeElabora WHERE HostId = @HostId;
