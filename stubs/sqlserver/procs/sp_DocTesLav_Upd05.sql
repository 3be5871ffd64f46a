-- 012 GoPlusService (machine driver 05): the work-order row of lot @YLotto on machine @JMacOpe
-- takes start, end, state and the values the machine sent.
UPDATE DocTesLav
SET    DInizio = @DInizio, TInizio = @TInizio, DFine = @DFine, TFine = @TFine, DesStato = @DesStato,
       MP101 = @MP101, MP102 = @MP102, MP103 = @MP103, MP104 = @MP104, MP105 = @MP105, MP106 = @MP106, MP107 = @MP107, MP108 = @MP108, MP109 = @MP109, MP110 = @MP110, MP111 = @MP111
WHERE  JMacOpe = @JMacOpe AND YLotto = @YLotto;
