-- 012 GoPlusService: the settings of mail service @ServiceId.
SELECT * FROM MailService WHERE ServiceId = @ServiceId;
