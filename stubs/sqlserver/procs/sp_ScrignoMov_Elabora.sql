-- 012 GoPlusService (Scrigno): prepares the staged movements of host @HostId for import: the
-- operation is an income (E) or, for a negative total, an outgoing (U).
UPDATE ScrignoMov SET TpOpe = CASE WHEN TotMov < 0 THEN 'U' ELSE 'E' END WHERE HostId = @HostId;
