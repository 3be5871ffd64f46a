-- 013 PlusCE: the counted quantity @Qt becomes the stock of item @CaId/@VarId, lot @YLotto, in depot @JDep; the correction is recorded with the stock it replaced.
INSERT INTO WinCeRettifiche (DDoc, JDep, CaId, VarId, YLotto, DScadenza, Um, QtPrima, Qt, UtenteIns, DIns)
SELECT @DDoc, @JDep, @CaId, COALESCE(@VarId, 0), COALESCE(@YLotto, ''), COALESCE(@DScadenza, 0), COALESCE(@Um, ''),
       COALESCE((SELECT QtEsi FROM Esistenze WHERE JDep = @JDep AND CaId = @CaId AND VarId = COALESCE(@VarId, 0) AND YLotto = COALESCE(@YLotto, '')), 0),
       @Qt, COALESCE(@UtenteIns, ''), COALESCE(@DIns, 0);
INSERT OR IGNORE INTO Esistenze (JDep, CaId, VarId, YLotto) VALUES (@JDep, @CaId, COALESCE(@VarId, 0), COALESCE(@YLotto, ''));
UPDATE Esistenze SET QtEsi = @Qt WHERE JDep = @JDep AND CaId = @CaId AND VarId = COALESCE(@VarId, 0) AND YLotto = COALESCE(@YLotto, '');
INSERT OR IGNORE INTO Lotti (CaId, YLotto, DScadenza) SELECT @CaId, @YLotto, COALESCE(@DScadenza, 0) WHERE COALESCE(@YLotto, '') <> '';
