-- 003 GoMailReport: number of decimals per kind (TpDecimali: Q quantity by unit of measure,
-- P price by currency, ...) and code (JDecimali: the unit or currency), read by sp_GetDecimali.
CREATE TABLE IF NOT EXISTS Decimali (
    TpDecimali TEXT NOT NULL,
    JDecimali  TEXT NOT NULL,
    NDecimali  INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY (TpDecimali, JDecimali)
);
