-- 012 GoPlusService: @ExecService = the first plan row of service @ServiceId due now (TExec
-- reached, hhmm, and not yet run today, yyyymmdd), marked as run today; 0 when none is due.
SELECT IFNULL((SELECT Riga FROM MailServicePlan WHERE ServiceId = @ServiceId AND TExec <= @TimeNow AND DLastExec < @DateNow ORDER BY Riga LIMIT 1), 0) AS "@ExecService";
UPDATE MailServicePlan SET DLastExec = @DateNow
WHERE ServiceId = @ServiceId AND Riga = (SELECT Riga FROM MailServicePlan WHERE ServiceId = @ServiceId AND TExec <= @TimeNow AND DLastExec < @DateNow ORDER BY Riga LIMIT 1);
