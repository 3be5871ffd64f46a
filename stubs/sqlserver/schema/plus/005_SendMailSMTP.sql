-- 005 SendMailSMTP: the SMTP profiles read by sp_SmtpUsers_KeyExt.
CREATE TABLE IF NOT EXISTS SmtpUsers (
    SmtpUser VARCHAR(3) COLLATE NOCASE PRIMARY KEY,
    MailServer VARCHAR(100),
    MailUser VARCHAR(100),
    MailPassword VARCHAR(100),
    MailPort SMALLINT,
    MailSsl BIT,
    MailImpSsl BIT,
    MailFrom VARCHAR(100),
    MailCcn VARCHAR(255)
);
