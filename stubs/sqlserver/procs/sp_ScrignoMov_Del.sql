-- 012 GoPlusService (Scrigno): clears the movements staged by host @HostId.
DELETE FROM ScrignoMov WHERE HostId = @HostId;
