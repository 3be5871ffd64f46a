-- 012 GoPlusService, MailAccessiPlus: the ERP's users and their daily accesses
-- (DAccesso yyyymmdd, OraAccesso hhmmss, DesMenu the application opened).
CREATE TABLE IF NOT EXISTS Utenti (
    Utente VARCHAR(20) COLLATE NOCASE PRIMARY KEY,
    DesUtente VARCHAR(50) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS UtentiAccessi (
    Utente VARCHAR(20) COLLATE NOCASE,
    Azienda VARCHAR(3) COLLATE NOCASE,
    DAccesso INT NOT NULL DEFAULT 0,
    OraAccesso INT NOT NULL DEFAULT 0,
    DesMenu VARCHAR(100) NOT NULL DEFAULT ''
);
