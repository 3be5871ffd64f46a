-- 012 GoPlusService: drops the statistics per customer and department of host @HostId.
DELETE FROM StatGU WHERE HostId = @HostId AND Stat = 1;
