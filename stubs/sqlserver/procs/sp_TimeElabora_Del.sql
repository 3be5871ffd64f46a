-- 012 GoPlusService (J12.15): drops the rows worked out for host @HostId.
DELETE FROM TimeElabora WHERE HostId = @HostId;
