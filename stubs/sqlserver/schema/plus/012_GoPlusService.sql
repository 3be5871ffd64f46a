-- 012 GoPlusService: the companies the service runs for (GoPlusService = 1) and the company-wide
-- switch of the ReWiDe sync read by sp_Aziende_Key.
CREATE TABLE IF NOT EXISTS Aziende (
    Azienda VARCHAR(3) COLLATE NOCASE PRIMARY KEY,
    RagSoc VARCHAR(100),
    Iso VARCHAR(2),
    PartitaIva VARCHAR(20),
    CodFiscale VARCHAR(20),
    NomeDb VARCHAR(50) COLLATE NOCASE,
    GoPlusService BIT,
    ReWiDeSync BIT NOT NULL DEFAULT 0
);
