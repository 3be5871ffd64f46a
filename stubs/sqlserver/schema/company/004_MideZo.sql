-- 004 MideZo: the company's general parameters read by sp_ParamGen_Key (one row).
CREATE TABLE IF NOT EXISTS ParamGen (
    MailSmtpUser VARCHAR(3)
);
