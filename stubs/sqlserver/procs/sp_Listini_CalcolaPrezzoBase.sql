-- 013 PlusCE: price of item @CaId/@VarId in list @JListino/@JValuta valid at @DPrezzo (the latest from that date back); @DValidita its date, 0 when none.
WITH p AS (SELECT * FROM Listini l WHERE l.JValuta = @JValuta AND l.JListino = @JListino AND l.CaId = @CaId AND l.VarId = COALESCE(@VarId, 0)
           AND l.DValidita <= @DPrezzo ORDER BY l.DValidita DESC LIMIT 1)
SELECT COALESCE((SELECT Pz FROM p), 0) AS "@Pz", COALESCE((SELECT Pz FROM p), 0) AS "@PzRif", COALESCE((SELECT DValidita FROM p), 0) AS "@DValidita";
