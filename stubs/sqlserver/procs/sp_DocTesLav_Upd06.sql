-- 012 GoPlusService (machine driver 06): the work-order row of lot @YLotto on machine @JMacOpe
-- takes start, end, state and the values the oven sent.
UPDATE DocTesLav
SET    DInizio = @DInizio, TInizio = @TInizio, DFine = @DFine, TFine = @TFine, DesStato = @DesStato,
       MP101 = @MP101, MP102 = @MP102, MP103 = @MP103, MP104 = @MP104, MP105 = @MP105, MP106 = @MP106, MP107 = @MP107, MP108 = @MP108, MP109 = @MP109, MP110 = @MP110, MP111 = @MP111, MP112 = @MP112, MP113 = @MP113, MP114 = @MP114, MP115 = @MP115, MP116 = @MP116, MP117 = @MP117
WHERE  JMacOpe = @JMacOpe AND YLotto = @YLotto;
