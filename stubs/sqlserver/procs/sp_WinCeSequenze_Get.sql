-- 013 PlusCE: the settings of document sequence @TpSeq/@JSeq; @Exists 0 when there is none.
SELECT t.TpSeq IS NOT NULL AS "@Exists",
       COALESCE(t.JCauMaga, '') AS "@JCauMaga",
       COALESCE(t.TpConto, 'N') AS "@TpConto",
       COALESCE(t.JConto, 0) AS "@JConto",
       COALESCE(t.TpContoDest, 'N') AS "@TpContoDest",
       COALESCE(t.JContoDest, 0) AS "@JContoDest",
       COALESCE(t.JDepPri, '') AS "@JDepPri",
       COALESCE(t.JDepSec, '') AS "@JDepSec",
       COALESCE(t.AgenteContoDest, 0) AS "@AgenteContoDest",
       COALESCE(t.ScontiContoDest, 0) AS "@ScontiContoDest",
       COALESCE(t.Lotti, 0) AS "@Lotti"
FROM (SELECT 1) one LEFT JOIN Sequenze t ON t.TpSeq = @TpSeq AND t.JSeq = @JSeq;
