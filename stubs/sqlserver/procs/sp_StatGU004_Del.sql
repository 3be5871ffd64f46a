-- 012 GoPlusService: drops the statistics per customer, month by month of host @HostId.
DELETE FROM StatGU WHERE HostId = @HostId AND Stat = 4;
