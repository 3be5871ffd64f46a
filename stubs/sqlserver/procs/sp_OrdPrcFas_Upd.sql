-- 012 GoPlusService (machine driver 01): the production phase of item @Ca and lot @YLotto (on
-- machine @JMacOpe / order @DocId when given) takes the quantity made, start, end and state.
UPDATE OrdPrcFas
SET    QtProd = @QtProd, DInizio = @DInizio, TInizio = @TInizio, DFine = @DFine, TFine = @TFine, DesStato = @DesStato
WHERE  YLotto = @YLotto
AND    CaId IN (SELECT CaId FROM Articoli WHERE Ca = @Ca)
AND   (IFNULL(@JMacOpe, '') = '' OR JMacOpe = @JMacOpe)
AND   (IFNULL(@DocId, 0) = 0 OR DocId = @DocId);
