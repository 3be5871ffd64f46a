-- 007 GoPlusCertificati: document headers (DocTes) and rows (DocRig), items (Articoli) with the
-- certificate type they need (Certificati: template, output folder and names, attachment folder),
-- the lots/serial codes of each row (DocRigLotti), countries of origin (TabDes 'NAZ') and the
-- document attachments written by sp_DocAll_Ins (DocAll). Dates are yyyymmdd numbers.
CREATE TABLE IF NOT EXISTS DocTes (
    DocId INTEGER PRIMARY KEY AUTOINCREMENT,
    YDoc INT NOT NULL DEFAULT 0,
    JSeqDoc VARCHAR(4),
    DDoc INT NOT NULL DEFAULT 0,
    RagSoc VARCHAR(100),
    Indirizzo VARCHAR(100),
    Cap VARCHAR(10),
    Citta VARCHAR(60),
    Provincia VARCHAR(2)
);
CREATE TABLE IF NOT EXISTS DocRig (
    RigaId INTEGER PRIMARY KEY AUTOINCREMENT,
    DocId INT NOT NULL,
    Riga INT NOT NULL DEFAULT 0,
    Ca VARCHAR(30) COLLATE NOCASE,
    CaExt VARCHAR(30),
    Um VARCHAR(3),
    Qt DECIMAL(18,5) NOT NULL DEFAULT 0,
    RifOrd VARCHAR(30),
    DRifOrd INT NOT NULL DEFAULT 0,
    NumItemPA VARCHAR(10),
    YDocOcl VARCHAR(20),
    DDocOcl INT NOT NULL DEFAULT 0,
    Allegati VARCHAR(300)
);
CREATE TABLE IF NOT EXISTS Articoli (
    CaId INTEGER PRIMARY KEY,
    Ca VARCHAR(30) NOT NULL COLLATE NOCASE,
    DesArt VARCHAR(100),
    DesArtEN VARCHAR(100),
    Nomenclatura VARCHAR(20),
    Origine VARCHAR(4),
    TpCertificato VARCHAR(2)
);
CREATE TABLE IF NOT EXISTS Certificati (
    TpCertificato VARCHAR(2) PRIMARY KEY,
    DesCertificato VARCHAR(100),
    TpFile VARCHAR(2),
    FileOrigine VARCHAR(300),
    FileCertificato VARCHAR(100),
    PathCertificato VARCHAR(300),
    PathAllegati VARCHAR(300),
    TpAllCertificato VARCHAR(6)
);
CREATE TABLE IF NOT EXISTS DocRigLotti (
    RigaId INT NOT NULL,
    YLotto VARCHAR(30),
    TpLotto VARCHAR(1),
    DScadenza1 INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS TabDes (
    TpTab VARCHAR(9) NOT NULL COLLATE NOCASE,
    JTab VARCHAR(18) NOT NULL COLLATE NOCASE,
    DesTab VARCHAR(150) NOT NULL DEFAULT '',
    PRIMARY KEY (TpTab, JTab)
);
CREATE TABLE IF NOT EXISTS DocAll (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    DocTp VARCHAR(3),
    DocId INT,
    TpAll VARCHAR(6),
    Note VARCHAR(100),
    Url VARCHAR(300)
);
