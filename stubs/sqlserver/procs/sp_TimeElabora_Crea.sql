-- 012 GoPlusService: works out the clockings of day @DReg for host @HostId: one row per
-- clocking (in/out) and, per employee, a total row (TpReg 'Z') with the time worked from the
-- first in to the last out; an odd number of clockings is an error.
DELETE FROM TimeElabora WHERE HostId = @HostId;
INSERT INTO TimeElabora (HostId, JDipendente, Ordine, TpReg, TReg, DesReg)
SELECT @HostId, JDipendente, TReg, TpTimbratura, printf('%02d:%02d', TReg / 100, TReg % 100), CASE TpTimbratura WHEN 'E' THEN 'Entrata' ELSE 'Uscita' END
FROM TimeTimbrature WHERE DReg = @DReg;
INSERT INTO TimeElabora (HostId, JDipendente, Ordine, TpReg, TLavoro, MsgErrore)
SELECT @HostId, JDipendente, 9999, 'Z',
       printf('%02d:%02d', (MAX(TReg / 100 * 60 + TReg % 100) - MIN(TReg / 100 * 60 + TReg % 100)) / 60, (MAX(TReg / 100 * 60 + TReg % 100) - MIN(TReg / 100 * 60 + TReg % 100)) % 60),
       CASE WHEN COUNT(*) % 2 = 1 THEN 'Timbrature dispari' ELSE '' END
FROM TimeTimbrature WHERE DReg = @DReg GROUP BY JDipendente;
