-- The SMTP profile of one user code, with the Bcc recipients of the profile (Plus).
SELECT * FROM SmtpUsers WHERE SmtpUser = @SmtpUser;
