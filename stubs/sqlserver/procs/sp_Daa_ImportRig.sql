-- 012 GoPlusService (DAA import): a row of DAA @DocId, the item found by its code (CaId 0 when
-- unknown).
INSERT INTO DaaRig (DocId, JValuta, CaId, CodArticolo, CodAccisa, DesComm, Gradazione, Colli, QtCartone, NumConfe, VolConfe, QtLitri, PesoLordo, PesoNetto)
VALUES (@DocId, @JValuta, IFNULL((SELECT CaId FROM Articoli WHERE Ca = @CodArticolo), 0), @CodArticolo, @CodAccisa, @DesComm, @Gradazione, @Colli,
        @QtCartone, @NumConfe, @VolConfe, @QtLitri, @PesoLordo, @PesoNetto);
