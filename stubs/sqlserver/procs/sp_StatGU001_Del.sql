-- 012 GoPlusService (J12.20): drops the statistics per customer and department of host @HostId.
DELETE FROM StatGU WHERE HostId = @HostId AND Stat = 1;
