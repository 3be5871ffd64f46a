-- 013 PlusCE: records an inventory count @Qt of item @CaId/@VarId, lot @YLotto, in depot @JDep / bay @JVano on @DDoc; @MsgErrore '' when done.
INSERT INTO WinCeInventario (AppId, DDoc, JDep, JVano, CaId, VarId, YLotto, DScadenza, Qt)
VALUES (@AppId, @DDoc, COALESCE(@JDep, ''), COALESCE(@JVano, ''), @CaId, COALESCE(@VarId, 0), COALESCE(@YLotto, ''), COALESCE(@DScadenza, 0), @Qt);
SELECT '' AS "@MsgErrore";
