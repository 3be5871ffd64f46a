-- 013 PlusCE: payment @JPagamento (coded table PAG) and the account's bank; @Exists 0 when the payment is unknown.
SELECT EXISTS (SELECT 1 FROM TabDes WHERE TpTab = 'PAG' AND JTab = @JPagamento) AS "@Exists",
       COALESCE((SELECT JBanca FROM CliFor WHERE TpConto = @TpConto AND JConto = @JConto), 0) AS "@JBanca";
