-- 012 GoPlusService: gathers for host @HostId the program errors not yet mailed.
INSERT INTO CheckErrors (HostId, DesErrore)
SELECT @HostId, Utente || ' - ' || DesErrore FROM ErroriProgramma WHERE Inviato = 0 ORDER BY DErrore;
UPDATE ErroriProgramma SET Inviato = 1 WHERE Inviato = 0;
