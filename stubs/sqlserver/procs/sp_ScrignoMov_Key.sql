-- 012 GoPlusService (Scrigno): the movements staged by host @HostId, in file order.
SELECT RigaMov, JHotel, DReg, CodOpe, CodDoc, CodPag1 AS CodPag, TpOpe, YDoc, RagSoc, TotMov
FROM   ScrignoMov
WHERE  HostId = @HostId
ORDER BY RigaMov;
