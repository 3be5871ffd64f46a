-- 012 GoPlusService: the settings each job of the service reads before doing any work (one row
-- per table where the job is configured, none where it is not): mail services and their plan,
-- document sequences to notify, the parameters of each sync (window TxxxIni/TxxxFin as hhmmss,
-- interval TxxxInt in seconds), machine drivers and attachment types to import.
CREATE TABLE IF NOT EXISTS MailService (
    ServiceId SMALLINT PRIMARY KEY,
    MailSmtpUser VARCHAR(3),
    MailTo VARCHAR(255),
    MailObj VARCHAR(255),
    MailMsg VARCHAR(2000),
    MailGg SMALLINT NOT NULL DEFAULT 0,
    MailType VARCHAR(4),
    MailExcel BIT NOT NULL DEFAULT 0,
    ReportFM BIT NOT NULL DEFAULT 0,
    Utente VARCHAR(20),
    Check09 BIT NOT NULL DEFAULT 0,
    JListino VARCHAR(4),
    TpValMat VARCHAR(1),
    TpValMan VARCHAR(1)
);
-- The plan of a mail service: row Riga runs once a day from TExec (hhmm); DLastExec (yyyymmdd)
-- is the day it last ran. MailTo/MailObj/MailMsg are the row's own recipients and texts.
CREATE TABLE IF NOT EXISTS MailServicePlan (
    ServiceId SMALLINT NOT NULL,
    Riga SMALLINT NOT NULL,
    TExec INT NOT NULL DEFAULT 0,
    DLastExec INT NOT NULL DEFAULT 0,
    MailTo VARCHAR(255),
    MailObj VARCHAR(255),
    MailMsg VARCHAR(2000),
    PRIMARY KEY (ServiceId, Riga)
);
CREATE TABLE IF NOT EXISTS SequenzeMail (
    TpSeq VARCHAR(3) COLLATE NOCASE,
    JSeq VARCHAR(4) COLLATE NOCASE,
    NotDConsegna BIT NOT NULL DEFAULT 0,
    ObjDConsegna VARCHAR(255),
    MsgDConsegna VARCHAR(2000),
    GgDConsegna SMALLINT NOT NULL DEFAULT 0,
    NotDScadenza BIT NOT NULL DEFAULT 0,
    ObjDScadenza VARCHAR(255),
    MsgDScadenza VARCHAR(2000),
    GgDScadenza SMALLINT NOT NULL DEFAULT 0,
    MailFrom VARCHAR(100),
    TpMailTo1 VARCHAR(1) NOT NULL DEFAULT 'N',
    TpMailTo2 VARCHAR(1) NOT NULL DEFAULT 'N',
    TpMailTo3 VARCHAR(1) NOT NULL DEFAULT 'N',
    MailTo1 VARCHAR(100),
    MailTo2 VARCHAR(100),
    MailTo3 VARCHAR(100),
    PRIMARY KEY (TpSeq, JSeq)
);
CREATE TABLE IF NOT EXISTS LettereIntenti (
    JConto INT NOT NULL,
    NLettera VARCHAR(20),
    DLettera INT NOT NULL DEFAULT 0,
    DValidita INT NOT NULL DEFAULT 0,
    DScadenza INT NOT NULL DEFAULT 0,
    DRicevuta INT NOT NULL DEFAULT 0,
    DComunica INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ListiniOfferte (
    CaId INT NOT NULL,
    DScadenza INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS CliFor (
    TpConto VARCHAR(1) COLLATE NOCASE,
    JConto INT,
    RagSoc VARCHAR(100),
    RagSup VARCHAR(100),
    Indirizzo VARCHAR(100),
    Cap VARCHAR(10),
    Citta VARCHAR(60),
    Provincia VARCHAR(2),
    EMail VARCHAR(100),
    PRIMARY KEY (TpConto, JConto)
);
CREATE TABLE IF NOT EXISTS Articoli (
    Ca VARCHAR(30) COLLATE NOCASE PRIMARY KEY,
    CaId INT,
    DesArt VARCHAR(100)
);
CREATE TABLE IF NOT EXISTS Esercizi (
    Esercizio INT PRIMARY KEY,
    DInizio INT NOT NULL DEFAULT 0,
    DFine INT NOT NULL DEFAULT 0,
    JValuta VARCHAR(3)
);
CREATE TABLE IF NOT EXISTS ParamGen (
    ScorteDeposito BIT NOT NULL DEFAULT 0,
    TpConsegna VARCHAR(1) NOT NULL DEFAULT 'D',
    ReWiDeSync BIT NOT NULL DEFAULT 0,
    TpPersPrg VARCHAR(4) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS ParamWeb (
    ReportMailTo VARCHAR(255),
    ReportMailObj VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS ParamEdi (
    PathFilesOcl VARCHAR(300),
    MailToOcl VARCHAR(255),
    MailObjOcl VARCHAR(255)
);
CREATE TABLE IF NOT EXISTS ParamSbp (
    UtentePdf VARCHAR(20),
    PrinterPdf VARCHAR(100),
    PathDocPdf VARCHAR(300)
);
-- Modula WMS jobs: each TpJob runs once a day inside TExecIni..TExecFin (hhmmss); DLastExec is
-- the day it last ran; the outcome goes to MailTo.
CREATE TABLE IF NOT EXISTS ModulaWmsJobs (
    TpJob VARCHAR(6) COLLATE NOCASE PRIMARY KEY,
    TExecIni INT NOT NULL DEFAULT 0,
    TExecFin INT NOT NULL DEFAULT 0,
    DLastExec INT NOT NULL DEFAULT 0,
    MailFrom VARCHAR(100),
    MailTo VARCHAR(255),
    MailObj VARCHAR(255),
    MailMsg VARCHAR(2000)
);
CREATE TABLE IF NOT EXISTS ParamAcc (
    TpAmbienteWs VARCHAR(2) NOT NULL DEFAULT 'N',
    PathWs VARCHAR(300),
    UserNameWs VARCHAR(50),
    PasswordWs VARCHAR(50),
    MailSmtpUserWs VARCHAR(3),
    MailToWs VARCHAR(255),
    LockedWs BIT NOT NULL DEFAULT 0,
    ErroreWs VARCHAR(1024),
    TSyncIniWs INT NOT NULL DEFAULT 0,
    TSyncFinWs INT NOT NULL DEFAULT 0,
    TSyncIntWs INT NOT NULL DEFAULT 0,
    PathImpDaa VARCHAR(300),
    MailSmtpImpDaa VARCHAR(3),
    MailToImpDaa VARCHAR(255),
    TSyncIniImpDaa INT NOT NULL DEFAULT 0,
    TSyncFinImpDaa INT NOT NULL DEFAULT 0,
    TSyncIntImpDaa INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ParamScr (
    PathImport VARCHAR(300),
    SmtpUser VARCHAR(3),
    MailTo VARCHAR(255),
    TImportIni INT NOT NULL DEFAULT 0,
    TImportFin INT NOT NULL DEFAULT 0,
    TImportInt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ParamCom (
    DocImpianti BIT NOT NULL DEFAULT 0,
    PathDocImpianti VARCHAR(300),
    TpPathDocImpianti VARCHAR(1),
    TDocImpiantiIni INT NOT NULL DEFAULT 0,
    TDocImpiantiFin INT NOT NULL DEFAULT 0,
    TDocImpiantiInt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ParamSca (
    DataBasePm VARCHAR(50),
    TSyncPmIni INT NOT NULL DEFAULT 0,
    TSyncPmFin INT NOT NULL DEFAULT 0,
    TSyncPmInt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ParamTra (
    PathImport1 VARCHAR(300),
    PathImport2 VARCHAR(300),
    PathImport3 VARCHAR(300),
    PathCommesse1 VARCHAR(300),
    PathCommesse2 VARCHAR(300),
    PathCommesse3 VARCHAR(300),
    JSeqCommessa VARCHAR(4),
    TpAllCommessa VARCHAR(6),
    TImportIni INT NOT NULL DEFAULT 0,
    TImportFin INT NOT NULL DEFAULT 0,
    TImportInt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ParamSte (
    FtpServer VARCHAR(100),
    FtpUser VARCHAR(50),
    FtpPassword VARCHAR(50),
    FtpPathSnd VARCHAR(300),
    NomeFileDdt VARCHAR(100),
    JSeqDocDdt VARCHAR(4),
    SmtpUser VARCHAR(3),
    MailToDdt VARCHAR(255),
    TDdtIni INT NOT NULL DEFAULT 0,
    TDdtFin INT NOT NULL DEFAULT 0,
    TDdtInt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ParamPgu (
    PathImport VARCHAR(300),
    MailSmtpUser VARCHAR(3),
    MailTo VARCHAR(255),
    TImportIni INT NOT NULL DEFAULT 0,
    TImportFin INT NOT NULL DEFAULT 0,
    TImportInt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ParamFat (
    UrlSync VARCHAR(300),
    TSyncIni INT NOT NULL DEFAULT 0,
    TSyncFin INT NOT NULL DEFAULT 0,
    TSyncTxInt INT NOT NULL DEFAULT 0,
    TSyncRxInt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ParamRwd (
    Url VARCHAR(300),
    CodUtente VARCHAR(50),
    PswUtente VARCHAR(50),
    CodDominio VARCHAR(50),
    CodAzienda VARCHAR(50),
    SmtpUser VARCHAR(3),
    TSyncIni INT NOT NULL DEFAULT 0,
    TSyncFin INT NOT NULL DEFAULT 0,
    TSyncInt INT NOT NULL DEFAULT 0
);
-- Machine drivers 01/05/06 (FTP), 02 (remote SQL Server), 04 (folder of programs).
CREATE TABLE IF NOT EXISTS MacchineOpeDrv01 (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    FtpServer VARCHAR(100),
    FtpUser VARCHAR(50),
    FtpPassword VARCHAR(50),
    TSyncIni INT NOT NULL DEFAULT 0,
    TSyncFin INT NOT NULL DEFAULT 0,
    TSyncInt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS MacchineOpeDrv02 (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    SqlServer VARCHAR(100),
    SqlUser VARCHAR(50),
    SqlPassword VARCHAR(50),
    SqlDatabase VARCHAR(50),
    TSyncIni INT NOT NULL DEFAULT 0,
    TSyncFin INT NOT NULL DEFAULT 0,
    TSyncInt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS MacchineOpeDrv04 (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    TpDriver VARCHAR(2),
    PathImport VARCHAR(300),
    TSyncIni INT NOT NULL DEFAULT 0,
    TSyncFin INT NOT NULL DEFAULT 0,
    TSyncInt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS MacchineOpeDrv05 (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    FtpServer VARCHAR(100),
    FtpUser VARCHAR(50),
    FtpPassword VARCHAR(50),
    TSyncIni INT NOT NULL DEFAULT 0,
    TSyncFin INT NOT NULL DEFAULT 0,
    TSyncInt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS MacchineOpeDrv06 (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    FtpServer VARCHAR(100),
    FtpUser VARCHAR(50),
    FtpPassword VARCHAR(50),
    TSyncIni INT NOT NULL DEFAULT 0,
    TSyncFin INT NOT NULL DEFAULT 0,
    TSyncInt INT NOT NULL DEFAULT 0
);
-- Attachment types: files put in FileImpAuto are imported inside TImpAutoIni..TImpAutoFin
-- (hhmmss) every TImpAutoInt seconds, or on the next pass when ForzaImpAuto is set.
CREATE TABLE IF NOT EXISTS TipiAllegati (
    JTab VARCHAR(6) COLLATE NOCASE PRIMARY KEY,
    DesTab VARCHAR(50),
    FileImpAuto VARCHAR(300) NOT NULL DEFAULT '',
    TImpAutoIni INT NOT NULL DEFAULT 0,
    TImpAutoFin INT NOT NULL DEFAULT 0,
    TImpAutoInt INT NOT NULL DEFAULT 0,
    ForzaImpAuto BIT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS DocAll (
    DocTp VARCHAR(3),
    DocId INT,
    TpAll VARCHAR(6),
    Note VARCHAR(100),
    Url VARCHAR(300)
);
CREATE TABLE IF NOT EXISTS DocTes (
    DocId INT PRIMARY KEY,
    TpDoc VARCHAR(3) COLLATE NOCASE,
    Anno INT NOT NULL DEFAULT 0,
    JSeqDoc VARCHAR(4),
    YDoc VARCHAR(10)
);
