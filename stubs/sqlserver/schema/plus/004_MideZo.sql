-- 004 MideZo: the SMTP profiles read by sp_SmtpUsers_Key.
CREATE TABLE IF NOT EXISTS SmtpUsers (
    SmtpUser VARCHAR(3) COLLATE NOCASE PRIMARY KEY,
    MailServer VARCHAR(100),
    MailFrom VARCHAR(100),
    MailUser VARCHAR(100),
    MailPassword VARCHAR(100),
    MailPort SMALLINT,
    MailSsl BIT,
    MailImpSsl BIT,
    MailProtocol VARCHAR(1)
);
