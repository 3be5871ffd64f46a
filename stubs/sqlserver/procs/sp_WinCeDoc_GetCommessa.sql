-- 013 PlusCE: job @AnnoCommessaIn/@JSeqCommessaIn/@YCommessaIn; @Exists 0 when there is none.
SELECT t.CommessaId IS NOT NULL AS "@Exists",
       COALESCE(t.CommessaId, 0) AS "@CommessaId",
       COALESCE(t.AnnoCommessa, 0) AS "@AnnoCommessa",
       COALESCE(t.JSeqCommessa, '') AS "@JSeqCommessa",
       COALESCE(t.YCommessa, 0) AS "@YCommessa",
       COALESCE(t.JCliente, 0) AS "@JCliente"
FROM (SELECT 1) one LEFT JOIN Commesse t ON t.AnnoCommessa = @AnnoCommessaIn AND t.JSeqCommessa = @JSeqCommessaIn AND t.YCommessa = @YCommessaIn;
