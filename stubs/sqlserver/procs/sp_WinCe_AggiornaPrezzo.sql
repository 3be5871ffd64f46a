-- 013 PlusCE: writes price @Pz of item @CaId/@VarId in list @JListino/@JValuta from @DValidita on.
INSERT OR REPLACE INTO Listini (JValuta, JListino, CaId, VarId, DValidita, Pz)
SELECT @JValuta, @JListino, @CaId, COALESCE(@VarId, 0), @DValidita, @Pz WHERE COALESCE(@JListino, '') <> '';
