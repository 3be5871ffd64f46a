-- 012 GoPlusService (Scrigno): stages one movement record of a hotel file for host @HostId
-- (RigaMov counts the host's records from 0).
INSERT INTO ScrignoMov (HostId, RigaMov, JHotel, DReg, YDoc, DDoc, CodOpe, CodDoc, TotMov,
    CodIva1, CodIva2, CodIva3, CodIva4, CodIva5, TotIva1, TotIva2, TotIva3, TotIva4, TotIva5,
    CodPag1, CodPag2, CodPag3, CodPag4, CodPag5, TotPag1, TotPag2, TotPag3, TotPag4, TotPag5,
    Note, JClienteEqu, Nome, Cognome, RagSoc, Indirizzo, Cap, Citta, Nazione, PartitaIva, CodFiscale, NumCaparra)
VALUES (@HostId, (SELECT COUNT(*) FROM ScrignoMov WHERE HostId = @HostId), @JHotel, @DReg, @YDoc, @DDoc, @CodOpe, @CodDoc, @TotMov,
    @CodIva1, @CodIva2, @CodIva3, @CodIva4, @CodIva5, @TotIva1, @TotIva2, @TotIva3, @TotIva4, @TotIva5,
    @CodPag1, @CodPag2, @CodPag3, @CodPag4, @CodPag5, @TotPag1, @TotPag2, @TotPag3, @TotPag4, @TotPag5,
    @Note, @JClienteEqu, @Nome, @Cognome, @RagSoc, @Indirizzo, @Cap, @Citta, @Nazione, @PartitaIva, @CodFiscale, @NumCaparra);
