-- 012 GoPlusService (Scrigno): hotel @JHotel is imported up to registration date @DMaxReg.
UPDATE ScrignoHotel SET DUltReg = @DMaxReg WHERE JTab = @JHotel;
