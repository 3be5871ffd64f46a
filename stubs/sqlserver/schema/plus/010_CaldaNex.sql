-- 010 CaldaNex: the companies the service scans (GoPlusService = 1).
CREATE TABLE IF NOT EXISTS Aziende (
    Azienda VARCHAR(3) COLLATE NOCASE PRIMARY KEY,
    RagSoc VARCHAR(100),
    Iso VARCHAR(2),
    PartitaIva VARCHAR(20),
    CodFiscale VARCHAR(20),
    NomeDb VARCHAR(50) COLLATE NOCASE,
    GoPlusService BIT
);
