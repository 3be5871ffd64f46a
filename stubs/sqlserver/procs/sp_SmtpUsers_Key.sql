-- The SMTP profile of one user code (Plus).
SELECT * FROM SmtpUsers WHERE SmtpUser = @SmtpUser;
