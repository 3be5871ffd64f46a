-- 012 GoPlusService, syncs: hotel accounting files (Scrigno), plant documents,
-- Production Manager, cutting-job files, STEF delivery notes, machining records and the machine
-- drivers. Dates are yyyymmdd numbers, times hhmmss.

-- Scrigno: the hotels whose folders are read (DUltReg: last registration date confirmed), the
-- staged movements of a file per host, and the movements imported from them.
CREATE TABLE IF NOT EXISTS ScrignoHotel (
    JTab VARCHAR(10) COLLATE NOCASE PRIMARY KEY,
    DesTab VARCHAR(50),
    DUltReg INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ScrignoMov (
    HostId CHAR(12) NOT NULL,
    RigaMov INT NOT NULL,
    JHotel VARCHAR(10), DReg INT, YDoc VARCHAR(30), DDoc INT, CodOpe VARCHAR(5), CodDoc VARCHAR(5),
    TotMov DECIMAL(18,5),
    CodIva1 VARCHAR(5), CodIva2 VARCHAR(5), CodIva3 VARCHAR(5), CodIva4 VARCHAR(5), CodIva5 VARCHAR(5),
    TotIva1 DECIMAL(18,5), TotIva2 DECIMAL(18,5), TotIva3 DECIMAL(18,5), TotIva4 DECIMAL(18,5), TotIva5 DECIMAL(18,5),
    CodPag1 VARCHAR(5), CodPag2 VARCHAR(5), CodPag3 VARCHAR(5), CodPag4 VARCHAR(5), CodPag5 VARCHAR(5),
    TotPag1 DECIMAL(18,5), TotPag2 DECIMAL(18,5), TotPag3 DECIMAL(18,5), TotPag4 DECIMAL(18,5), TotPag5 DECIMAL(18,5),
    Note VARCHAR(100), JClienteEqu VARCHAR(15), Nome VARCHAR(50), Cognome VARCHAR(50), RagSoc VARCHAR(50),
    Indirizzo VARCHAR(50), Cap VARCHAR(10), Citta VARCHAR(50), Nazione VARCHAR(5), PartitaIva VARCHAR(16),
    CodFiscale VARCHAR(16), NumCaparra VARCHAR(8),
    TpOpe VARCHAR(1) NOT NULL DEFAULT '',
    PRIMARY KEY (HostId, RigaMov)
);
CREATE TABLE IF NOT EXISTS ScrignoMovImp (
    JHotel VARCHAR(10), DReg INT, YDoc VARCHAR(30), DDoc INT, CodOpe VARCHAR(5), CodDoc VARCHAR(5),
    TpOpe VARCHAR(1), TotMov DECIMAL(18,5), RagSoc VARCHAR(50)
);

-- Plant documents: the plants (customer JCliente) and the subfolders to register (PathDoc, as
-- attachment type TpAll, when SyncAll is set).
CREATE TABLE IF NOT EXISTS GmaImpianti (
    ImpiantoId INTEGER PRIMARY KEY,
    YImpianto INT NOT NULL,
    DesImpianto VARCHAR(50),
    JCliente INT
);
CREATE TABLE IF NOT EXISTS GmaPathDocImpianti (
    PathDoc VARCHAR(100) NOT NULL DEFAULT '',
    TpAll VARCHAR(6) NOT NULL DEFAULT '',
    SyncAll BIT NOT NULL DEFAULT 0
);

-- Production Manager database (ParamSca.DataBasePm): each run of its sp_Import / sp_Export.
CREATE TABLE IF NOT EXISTS PmSyncLog (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Procedura VARCHAR(20),
    DataOra DATETIME
);

-- Cutting jobs: the production orders the files are linked to.
CREATE TABLE IF NOT EXISTS Commesse (
    CommessaId INTEGER PRIMARY KEY,
    AnnoCommessa SMALLINT NOT NULL DEFAULT 0,
    JSeqCommessa VARCHAR(3) NOT NULL DEFAULT '',
    YCommessa INT NOT NULL DEFAULT 0,
    YSubCommessa SMALLINT NOT NULL DEFAULT 0,
    YDetCommessa SMALLINT NOT NULL DEFAULT 0
);

-- STEF: the delivery notes made from the customer orders' rows (TpDoc 'OCL'), the notes made
-- (TpDoc 'DDT', number YDdt of the carrier), the quantities delivered on each order row.
CREATE TABLE IF NOT EXISTS DocTes (
    DocId INTEGER PRIMARY KEY AUTOINCREMENT,
    TpDoc VARCHAR(3) COLLATE NOCASE,
    Anno SMALLINT NOT NULL DEFAULT 0,
    JSeqDoc VARCHAR(4),
    YDoc INT NOT NULL DEFAULT 0,
    DDoc INT NOT NULL DEFAULT 0,
    YDdt VARCHAR(30) NOT NULL DEFAULT '',
    DDdt INT NOT NULL DEFAULT 0,
    TpConto VARCHAR(1) NOT NULL DEFAULT 'N',
    JConto INT NOT NULL DEFAULT 0,
    JRecapito INT NOT NULL DEFAULT 0,
    Confermato BIT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS DocRig (
    RigaId INTEGER PRIMARY KEY AUTOINCREMENT,
    DocId INT NOT NULL,
    Riga INT NOT NULL DEFAULT 0,
    CaId INT NOT NULL DEFAULT 0,
    DesArt VARCHAR(100) NOT NULL DEFAULT '',
    Um VARCHAR(3) NOT NULL DEFAULT '',
    Pezzi DECIMAL(18,5) NOT NULL DEFAULT 0,
    PezziEvaso DECIMAL(18,5) NOT NULL DEFAULT 0,
    YLotto VARCHAR(30) NOT NULL DEFAULT '',
    DScadenza INT NOT NULL DEFAULT 0
);

-- Machining records from the XML files (one per file and ARRAYITEM index).
CREATE TABLE IF NOT EXISTS GuQM (
    FileXml VARCHAR(50) NOT NULL,
    FileIndexXml SMALLINT NOT NULL,
    Kind SMALLINT, Origin VARCHAR(30), Comment VARCHAR(15), TaskId SMALLINT, StationId SMALLINT,
    DurationUnit VARCHAR(15), Duration INT, PartCounter SMALLINT, RecordDate INT, RecordTime INT,
    Program VARCHAR(30),
    PRIMARY KEY (FileXml, FileIndexXml)
);

-- Machine drivers: the FTP folder (FtpRcvPath) and report mail of drivers 01/05/06, the cell
-- name and report mail of driver 02 (its own SQL database holds the table Lavorazione), the
-- programs found by driver 04, the production phases updated by driver 01 and the values
-- the machines of drivers 05/06 send for a work-order row (DocTesLav MP101-MP117).
CREATE TABLE IF NOT EXISTS MacchineOpeDrv01 (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    FtpRcvPath VARCHAR(300) NOT NULL DEFAULT '',
    SmtpUser VARCHAR(3),
    MailTo VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS MacchineOpeDrv02 (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    NomeCella VARCHAR(50),
    SmtpUser VARCHAR(3),
    MailTo VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS MacchineOpeDrv05 (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    FtpRcvPath VARCHAR(300) NOT NULL DEFAULT '',
    SmtpUser VARCHAR(3),
    MailTo VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS MacchineOpeDrv06 (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    FtpRcvPath VARCHAR(300) NOT NULL DEFAULT '',
    SmtpUser VARCHAR(3),
    MailTo VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS Lavorazione (
    Lotto VARCHAR(30),
    "Nome Cella" VARCHAR(50),
    Stato INT NOT NULL DEFAULT 0,
    "Inizio ciclo" DATETIME,
    "Fine ciclo" DATETIME
);
CREATE TABLE IF NOT EXISTS MacchineOpePrg (
    JTab VARCHAR(6) COLLATE NOCASE,
    CodPrg VARCHAR(30),
    NomePrg VARCHAR(50),
    FilePrg VARCHAR(150),
    PRIMARY KEY (JTab, FilePrg)
);
CREATE TABLE IF NOT EXISTS OrdPrcFas (
    RigaId INTEGER PRIMARY KEY AUTOINCREMENT,
    DocId INT NOT NULL DEFAULT 0,
    JMacOpe VARCHAR(4) NOT NULL DEFAULT '',
    CaId INT NOT NULL DEFAULT 0,
    YLotto VARCHAR(30) NOT NULL DEFAULT '',
    Qt DECIMAL(18,5) NOT NULL DEFAULT 0,
    QtProd DECIMAL(18,5) NOT NULL DEFAULT 0,
    DInizio INT NOT NULL DEFAULT 0,
    TInizio INT NOT NULL DEFAULT 0,
    DFine INT NOT NULL DEFAULT 0,
    TFine INT NOT NULL DEFAULT 0,
    DesStato VARCHAR(50) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS DocTesLav (
    RigaId INT PRIMARY KEY,
    JMacOpe VARCHAR(4) COLLATE NOCASE,
    YLotto VARCHAR(30),
    MP101 VARCHAR(20),
    MP102 DECIMAL(9,4),
    MP103 DECIMAL(9,4),
    MP104 DECIMAL(9,4),
    MP105 DECIMAL(9,4),
    MP106 DECIMAL(9,4),
    MP107 DECIMAL(9,4),
    MP108 DECIMAL(9,4),
    MP109 VARCHAR(20),
    MP110 DECIMAL(9,4),
    MP111 DECIMAL(9,4),
    MP112 DECIMAL(9,4),
    MP113 DECIMAL(9,4),
    MP114 DECIMAL(9,4),
    MP115 DECIMAL(9,4),
    MP116 DECIMAL(9,4),
    MP117 DECIMAL(9,4)
);
