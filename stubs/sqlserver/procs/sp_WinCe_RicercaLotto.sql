-- 013 PlusCE: lot @YLottoKey of item @CaId: its expiry and stock in depot @JDep; @ErrLotto 1 when the item has no such lot, 2 when @DScadenzaKey differs from its expiry.
WITH l AS (SELECT * FROM Lotti WHERE CaId = @CaId AND YLotto = @YLottoKey)
SELECT CASE WHEN NOT EXISTS (SELECT 1 FROM l) THEN 1
            WHEN COALESCE(@DScadenzaKey, 0) <> 0 AND @DScadenzaKey <> (SELECT DScadenza FROM l) THEN 2 ELSE 0 END AS "@ErrLotto",
       COALESCE((SELECT TpLotto FROM Articoli WHERE CaId = @CaId), '') AS "@TpLotto",
       COALESCE(@YLottoKey, '') AS "@YLotto",
       COALESCE((SELECT DScadenza FROM l), @DScadenzaKey, 0) AS "@DScadenza",
       COALESCE((SELECT MIN(RigaId) FROM DocRig WHERE DocId = @DocRifId AND CaId = @CaId AND YLotto = @YLottoKey AND Evaso = 'N'), 0) AS "@RigaRifId",
       COALESCE((SELECT SUM(QtEsi) FROM Esistenze WHERE JDep = @JDep AND CaId = @CaId AND YLotto = @YLottoKey), 0) AS "@QtEsi",
       COALESCE((SELECT SUM(Qt) FROM WinCeInventario WHERE DDoc = @DEsi AND JDep = @JDep AND CaId = @CaId AND YLotto = @YLottoKey), 0) AS "@QtRil";
