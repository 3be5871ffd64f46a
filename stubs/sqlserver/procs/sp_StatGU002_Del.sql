-- 012 GoPlusService: drops the statistics per agent, customer and department of host @HostId.
DELETE FROM StatGU WHERE HostId = @HostId AND Stat = 2;
