-- 012 GoPlusService: the settings of mail service @ServiceId with the recipients and texts of its plan row @Riga.
SELECT MailServicePlan.Riga AS ServiceRiga, MailServicePlan.MailTo, MailServicePlan.MailObj, MailServicePlan.MailMsg, MailService.MailSmtpUser
FROM MailServicePlan INNER JOIN MailService ON MailService.ServiceId = MailServicePlan.ServiceId
WHERE MailServicePlan.ServiceId = @ServiceId AND MailServicePlan.Riga = @Riga;
