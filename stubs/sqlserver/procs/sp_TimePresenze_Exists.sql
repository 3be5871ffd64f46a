-- 012 GoPlusService: @Exists = some clocking was registered on day @DReg.
SELECT EXISTS (SELECT 1 FROM TimeTimbrature WHERE DReg = @DReg) AS "@Exists";
