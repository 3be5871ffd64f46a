-- 013 PlusCE: the destination account @TpConto/@JConto and its agent; @Exists 0 when there is none.
SELECT t.JConto IS NOT NULL AS "@Exists",
       COALESCE(t.JAgente, 0) AS "@JAgente"
FROM (SELECT 1) one LEFT JOIN CliFor t ON t.TpConto = @TpConto AND t.JConto = @JConto;
