-- 012 GoPlusService: drops the statistics per class and group of items, month by month of host @HostId.
DELETE FROM StatGU WHERE HostId = @HostId AND Stat = 3;
