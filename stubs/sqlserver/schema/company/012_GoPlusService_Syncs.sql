-- 012 GoPlusService, syncs: EDI customer orders, the background print queue,
-- Modula WMS exchange, ReWiDe queue and stock check, customs (Dogane) files and DAA imports.
-- Dates are yyyymmdd numbers, times hhmmss.

-- EDI: a customer is found by the sender ids of the BGM line (IdEdi1/IdEdi2), its delivery
-- point by the NAD code and qualifier (CodEdi/QCodEdi); an item by its EAN code or its code at
-- the customer (CaExt of the row). DocRig.Matricola keeps the EDI price as text.
CREATE TABLE IF NOT EXISTS CliFor (
    TpConto VARCHAR(1) COLLATE NOCASE,
    JConto INT,
    RagSoc VARCHAR(100),
    Citta VARCHAR(60),
    PartitaIva VARCHAR(20),
    IdEdi1 VARCHAR(35),
    IdEdi2 VARCHAR(4)
);
CREATE TABLE IF NOT EXISTS Recapiti (
    TpConto CHAR(1) NOT NULL,
    JConto INT NOT NULL,
    JRecapito INT NOT NULL,
    RagSoc VARCHAR(50) NOT NULL DEFAULT '',
    Citta VARCHAR(50) NOT NULL DEFAULT '',
    CodEdi VARCHAR(17) NOT NULL DEFAULT '',
    QCodEdi VARCHAR(3) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS Articoli (
    CaId INTEGER PRIMARY KEY,
    Ca VARCHAR(30) NOT NULL COLLATE NOCASE,
    DesArt VARCHAR(100),
    Um VARCHAR(3) NOT NULL DEFAULT '',
    Marca VARCHAR(20) NOT NULL DEFAULT '',
    CodEan VARCHAR(35) NOT NULL DEFAULT '',
    QtCartone DECIMAL(18,5) NOT NULL DEFAULT 0,
    PzVendita DECIMAL(18,5) NOT NULL DEFAULT 0,
    CodICQRF VARCHAR(8) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS DocTes (
    DocId INTEGER PRIMARY KEY AUTOINCREMENT,
    TpDoc VARCHAR(3) COLLATE NOCASE,
    Anno SMALLINT NOT NULL DEFAULT 0,
    JSeqDoc VARCHAR(4),
    YDoc INT NOT NULL DEFAULT 0,
    DDoc INT NOT NULL DEFAULT 0,
    TpConto VARCHAR(1) NOT NULL DEFAULT 'N',
    JConto INT NOT NULL DEFAULT 0,
    JRecapito INT NOT NULL DEFAULT 0,
    JValuta VARCHAR(3) NOT NULL DEFAULT '',
    RifOrd VARCHAR(30) NOT NULL DEFAULT '',
    DRifOrd INT NOT NULL DEFAULT 0,
    DConsegna INT NOT NULL DEFAULT 0,
    Note VARCHAR(210) NOT NULL DEFAULT '',
    Confermato BIT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS DocRig (
    RigaId INTEGER PRIMARY KEY AUTOINCREMENT,
    DocId INT NOT NULL,
    CaId INT NOT NULL DEFAULT 0,
    Ca VARCHAR(30) NOT NULL DEFAULT '',
    CaExt VARCHAR(35),
    DesArt VARCHAR(100) NOT NULL DEFAULT '',
    Um VARCHAR(3) NOT NULL DEFAULT '',
    Qt DECIMAL(18,5) NOT NULL DEFAULT 0,
    PzNetto DECIMAL(18,5) NOT NULL DEFAULT 0,
    Matricola VARCHAR(30) NOT NULL DEFAULT '',
    Note VARCHAR(140) NOT NULL DEFAULT ''
);

-- Background print queue: one row per document to print (StDocAuto 1: to the row's printer with
-- its layout FileFrs; 0: to a PDF under ParamSbp.PathDocPdf, mailed when a recipient is set).
-- Errore marks rows the print program gave up on (cleared by sp_DocSbp_DelErr).
CREATE TABLE IF NOT EXISTS DocSbp (
    SpoolId INTEGER PRIMARY KEY AUTOINCREMENT,
    DocId INT NOT NULL,
    TpDoc VARCHAR(3) NOT NULL DEFAULT '',
    StDocAuto BIT NOT NULL DEFAULT 0,
    PrinterName VARCHAR(100) NOT NULL DEFAULT '',
    FileFrs VARCHAR(100) NOT NULL DEFAULT '',
    PrefFile VARCHAR(10) NOT NULL DEFAULT '',
    MailFrom VARCHAR(100) NOT NULL DEFAULT '',
    MailTo VARCHAR(255) NOT NULL DEFAULT '',
    MailCc VARCHAR(255) NOT NULL DEFAULT '',
    MailCcn VARCHAR(255) NOT NULL DEFAULT '',
    MailObj VARCHAR(255) NOT NULL DEFAULT '',
    MailMsg VARCHAR(2000) NOT NULL DEFAULT '',
    Errore BIT NOT NULL DEFAULT 0
);

-- Modula WMS exchange tables (the WMS reads the Exp* ones and fills the Imp* ones): items,
-- locations, movements made in the WMS, substituted codes, and the WMS stock (Giacenze).
CREATE TABLE IF NOT EXISTS ModulaExpArticoli (
    Ca VARCHAR(30) NOT NULL COLLATE NOCASE PRIMARY KEY,
    DesArt VARCHAR(100),
    Um VARCHAR(3)
);
CREATE TABLE IF NOT EXISTS ModulaUbicazioni (
    Ca VARCHAR(30) NOT NULL COLLATE NOCASE,
    Ubicazione VARCHAR(30) NOT NULL,
    Esportata BIT NOT NULL DEFAULT 0,
    Importata BIT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ModulaImpMovimenti (
    MovId INTEGER PRIMARY KEY AUTOINCREMENT,
    Ca VARCHAR(30) NOT NULL COLLATE NOCASE,
    Qt DECIMAL(18,5) NOT NULL DEFAULT 0,
    Importato BIT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ModulaSosCodici (
    CaOld VARCHAR(30) NOT NULL COLLATE NOCASE,
    CaNew VARCHAR(30) NOT NULL COLLATE NOCASE,
    Eseguito BIT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ModulaGiacenze (
    Ca VARCHAR(30) NOT NULL COLLATE NOCASE PRIMARY KEY,
    QtWms DECIMAL(18,5) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS Esistenze (
    JDep VARCHAR(4) NOT NULL COLLATE NOCASE,
    CaId INT NOT NULL,
    VarId INT NOT NULL DEFAULT 0,
    YLotto VARCHAR(30) NOT NULL DEFAULT '' COLLATE NOCASE,
    QtEsi DECIMAL(18,5) NOT NULL DEFAULT 0,
    PRIMARY KEY (JDep, CaId, VarId, YLotto)
);

-- DAA (excise documents) imported from xml files: header found by the recipient's VAT number.
CREATE TABLE IF NOT EXISTS DaaTes (
    DocId INTEGER PRIMARY KEY AUTOINCREMENT,
    Anno SMALLINT NOT NULL DEFAULT 0,
    JSeqDoc VARCHAR(3) NOT NULL DEFAULT '',
    YDoc INT NOT NULL DEFAULT 0,
    TpConto VARCHAR(1) NOT NULL DEFAULT 'C',
    JConto INT NOT NULL DEFAULT 0,
    JValuta VARCHAR(3) NOT NULL DEFAULT '',
    PartitaIva VARCHAR(30) NOT NULL DEFAULT '',
    PartitaIvaVettore VARCHAR(30) NOT NULL DEFAULT '',
    YFat VARCHAR(35) NOT NULL DEFAULT '',
    DFat INT NOT NULL DEFAULT 0,
    DSpedizione INT NOT NULL DEFAULT 0,
    OraSpedizione INT NOT NULL DEFAULT 0,
    Targa VARCHAR(35) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS DaaRig (
    RigaId INTEGER PRIMARY KEY AUTOINCREMENT,
    DocId INT NOT NULL,
    JValuta VARCHAR(3) NOT NULL DEFAULT '',
    CaId INT NOT NULL DEFAULT 0,
    CodArticolo VARCHAR(24) NOT NULL DEFAULT '',
    CodAccisa VARCHAR(18) NOT NULL DEFAULT '',
    DesComm VARCHAR(50) NOT NULL DEFAULT '',
    Gradazione DECIMAL(9,4) NOT NULL DEFAULT 0,
    Colli INT NOT NULL DEFAULT 0,
    QtCartone INT NOT NULL DEFAULT 0,
    NumConfe INT NOT NULL DEFAULT 0,
    VolConfe DECIMAL(18,5) NOT NULL DEFAULT 0,
    QtLitri DECIMAL(18,5) NOT NULL DEFAULT 0,
    PesoLordo DECIMAL(18,5) NOT NULL DEFAULT 0,
    PesoNetto DECIMAL(18,5) NOT NULL DEFAULT 0
);

-- Customs telematic service: the files of each environment (TpAmbiente P test, R real).
-- Stato: 0 to send (FileXml is the message), 1 sent (the service's ticket in Protocollo),
-- 2 outcome loaded (Esito, Errore when rejected). EMCS files the service hands out land in
-- DoganeEmcs. ParamAcc.LockedWs/ErroreWs are set by sp_ParamAcc_LockedWs.
CREATE TABLE IF NOT EXISTS DoganeTes (
    FileId INTEGER PRIMARY KEY AUTOINCREMENT,
    TpAmbiente VARCHAR(1) NOT NULL,
    CodFlusso VARCHAR(20) NOT NULL DEFAULT '',
    FileXml TEXT NOT NULL DEFAULT '',
    Stato SMALLINT NOT NULL DEFAULT 0,
    Protocollo VARCHAR(50) NOT NULL DEFAULT '',
    DesEsito VARCHAR(1024) NOT NULL DEFAULT '',
    Errore BIT NOT NULL DEFAULT 0,
    Riportato BIT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS DoganeEmcs (
    EmcsId INTEGER PRIMARY KEY AUTOINCREMENT,
    TpAmbiente VARCHAR(1) NOT NULL,
    NomeFile VARCHAR(100) NOT NULL DEFAULT '',
    FileXml TEXT NOT NULL DEFAULT ''
);

-- ReWiDe (wine registry web service). ReWiDeSync is the queue of what must reach the registry:
-- OpItem I insert, D delete, T transfer; TpItem M causal (CauMagazzino), C/F account (IdSubItem:
-- its address), T carrier, A item (CaId), D stock document, V transport document (MVV). A row is
-- deleted when the registry has taken it (sp_ReWiDeSync_Commit).
CREATE TABLE IF NOT EXISTS ReWiDeSync (
    SyncId INTEGER PRIMARY KEY AUTOINCREMENT,
    OpItem VARCHAR(1) NOT NULL,
    TpItem VARCHAR(1) NOT NULL,
    IdItem INT NOT NULL DEFAULT 0,
    IdSubItem INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS TabDes (
    TpTab VARCHAR(9) NOT NULL COLLATE NOCASE,
    JTab VARCHAR(18) NOT NULL COLLATE NOCASE,
    DesTab VARCHAR(150) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS CauMagazzino (
    JTab VARCHAR(4) NOT NULL PRIMARY KEY COLLATE NOCASE,
    JOpeRwd1 VARCHAR(10) NOT NULL DEFAULT '',
    JEsoneroRwd VARCHAR(10) NOT NULL DEFAULT '',
    TpContoRwd VARCHAR(1) NOT NULL DEFAULT '',
    TpContoDestRwd VARCHAR(1) NOT NULL DEFAULT '',
    CauTraDepRwd BIT NOT NULL DEFAULT 0,
    CauCarTraRwd BIT NOT NULL DEFAULT 0,
    Lotti BIT NOT NULL DEFAULT 0,
    ReWiDeNo BIT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS CliFor (
    TpConto VARCHAR(1) COLLATE NOCASE,
    JConto INT,
    RagSup VARCHAR(100) NOT NULL DEFAULT '',
    Nome VARCHAR(50) NOT NULL DEFAULT '',
    Cognome VARCHAR(50) NOT NULL DEFAULT '',
    Indirizzo VARCHAR(100) NOT NULL DEFAULT '',
    Cap VARCHAR(10) NOT NULL DEFAULT '',
    CodProvincia VARCHAR(2) NOT NULL DEFAULT '',
    CodComune VARCHAR(6) NOT NULL DEFAULT '',
    CodNazione VARCHAR(3) NOT NULL DEFAULT '',
    CodFiscale VARCHAR(16) NOT NULL DEFAULT '',
    PersFisica BIT NOT NULL DEFAULT 0,
    Intra BIT NOT NULL DEFAULT 0,
    SoggettoEstero BIT NOT NULL DEFAULT 0,
    CodOperatoreAccisa VARCHAR(20) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS Recapiti (
    TpConto CHAR(1) NOT NULL,
    JConto INT NOT NULL,
    JRecapito INT NOT NULL,
    RagSup VARCHAR(100) NOT NULL DEFAULT '',
    Nome VARCHAR(50) NOT NULL DEFAULT '',
    Cognome VARCHAR(50) NOT NULL DEFAULT '',
    Indirizzo VARCHAR(100) NOT NULL DEFAULT '',
    Cap VARCHAR(10) NOT NULL DEFAULT '',
    CodProvincia VARCHAR(2) NOT NULL DEFAULT '',
    CodComune VARCHAR(6) NOT NULL DEFAULT '',
    CodNazione VARCHAR(3) NOT NULL DEFAULT '',
    CodFiscale VARCHAR(16) NOT NULL DEFAULT '',
    PartitaIva VARCHAR(20) NOT NULL DEFAULT '',
    PersFisica BIT NOT NULL DEFAULT 0,
    Intra BIT NOT NULL DEFAULT 0,
    SoggettoEstero BIT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS Articoli (
    CaId INTEGER PRIMARY KEY,
    Ca VARCHAR(30) NOT NULL COLLATE NOCASE,
    DesSup VARCHAR(100) NOT NULL DEFAULT '',
    CodCategoria VARCHAR(10) NOT NULL DEFAULT '',
    CodClassificazione VARCHAR(10) NOT NULL DEFAULT '',
    CodStatoFisico VARCHAR(10) NOT NULL DEFAULT '',
    CodCapacita VARCHAR(10) NOT NULL DEFAULT '',
    CodColore VARCHAR(10) NOT NULL DEFAULT '',
    Annata SMALLINT NOT NULL DEFAULT 0,
    CodZonaViticola VARCHAR(10) NOT NULL DEFAULT '',
    CodDopIgp VARCHAR(10) NOT NULL DEFAULT '',
    CodPraticaEno VARCHAR(10) NOT NULL DEFAULT '',
    AttoCert VARCHAR(1) NOT NULL DEFAULT '',
    NCertificato VARCHAR(20) NOT NULL DEFAULT '',
    DCertificato INT NOT NULL DEFAULT 0,
    Gradazione DECIMAL(9,4) NOT NULL DEFAULT 0,
    TpLotto VARCHAR(1) NOT NULL DEFAULT 'N',
    ReWiDeNo BIT NOT NULL DEFAULT 0,
    ProdottoRwdId INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS DocTes (
    DocId INTEGER PRIMARY KEY AUTOINCREMENT,
    YDdt VARCHAR(15) NOT NULL DEFAULT '',
    DDdt INT NOT NULL DEFAULT 0,
    AnnoFat SMALLINT NOT NULL DEFAULT 0,
    JSeqFat VARCHAR(4) NOT NULL DEFAULT '',
    YFat INT NOT NULL DEFAULT 0,
    DFat INT NOT NULL DEFAULT 0,
    DesCauMaga VARCHAR(50) NOT NULL DEFAULT '',
    JCauMaga VARCHAR(4) NOT NULL DEFAULT '',
    JDepPri VARCHAR(4) NOT NULL DEFAULT '',
    TpContoDest VARCHAR(1) NOT NULL DEFAULT 'N',
    JContoDest INT NOT NULL DEFAULT 0,
    JVettore1 INT NOT NULL DEFAULT 0,
    DPartenza INT NOT NULL DEFAULT 0,
    OraPartenza VARCHAR(5) NOT NULL DEFAULT '',
    Targa VARCHAR(20) NOT NULL DEFAULT '',
    DocRwdId INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS DocTesExt (
    DocId INT NOT NULL PRIMARY KEY,
    JAcquirenteMvv INT NOT NULL DEFAULT 0,
    JTrasportoMvv VARCHAR(4) NOT NULL DEFAULT '',
    JMezzoMvv VARCHAR(4) NOT NULL DEFAULT '',
    LSpedIndirizzoMvv VARCHAR(100) NOT NULL DEFAULT '',
    LSpedCapMvv VARCHAR(10) NOT NULL DEFAULT '',
    LSpedComuneMvv VARCHAR(10) NOT NULL DEFAULT '',
    LSpedProvinciaMvv VARCHAR(2) NOT NULL DEFAULT '',
    TargaRimorchioMvv VARCHAR(20) NOT NULL DEFAULT '',
    ConducenteNomeMvv VARCHAR(50) NOT NULL DEFAULT '',
    ConducenteCognomeMvv VARCHAR(50) NOT NULL DEFAULT '',
    ConducenteEmailMvv VARCHAR(100) NOT NULL DEFAULT '',
    ConducentePrefCellMvv VARCHAR(5) NOT NULL DEFAULT '',
    ConducenteNumCellMvv VARCHAR(20) NOT NULL DEFAULT '',
    NoteAltreMvv VARCHAR(200) NOT NULL DEFAULT '',
    NoteAttestatiMvv VARCHAR(200) NOT NULL DEFAULT '',
    NumMvv VARCHAR(30) NOT NULL DEFAULT '',
    MarcaTemp VARCHAR(50) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS DocRig (
    RigaId INTEGER PRIMARY KEY AUTOINCREMENT,
    DocId INT NOT NULL,
    Riga INT NOT NULL DEFAULT 0,
    JCauMaga VARCHAR(4) NOT NULL DEFAULT '',
    JDep VARCHAR(4) NOT NULL DEFAULT '',
    YLotto VARCHAR(30) NOT NULL DEFAULT '',
    QtCartone DECIMAL(18,5) NOT NULL DEFAULT 0,
    Colli INT NOT NULL DEFAULT 0,
    Nomenclatura VARCHAR(20) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS DocRigLot (
    RigaLotId INTEGER PRIMARY KEY AUTOINCREMENT,
    RigaId INT NOT NULL,
    YLotto VARCHAR(30) NOT NULL DEFAULT '',
    DScadenza INT NOT NULL DEFAULT 0,
    Qt DECIMAL(18,5) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS Sequenze (
    TpSeq VARCHAR(3) NOT NULL,
    JSeq VARCHAR(3) NOT NULL,
    Lotti BIT NOT NULL DEFAULT 0,
    TpDocRifVini VARCHAR(3) NOT NULL DEFAULT '',
    TpInsQtColli VARCHAR(1) NOT NULL DEFAULT 'N'
);
CREATE TABLE IF NOT EXISTS Depositi (
    JTab VARCHAR(4) NOT NULL PRIMARY KEY COLLATE NOCASE,
    DesTab VARCHAR(50) NOT NULL DEFAULT '',
    CodICQRF VARCHAR(8) NOT NULL DEFAULT '',
    JForniCarTraRwd INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ParamGen (
    KeyTab SMALLINT NOT NULL DEFAULT 0,
    Lotti BIT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ParamRwd (
    KeyTab SMALLINT NOT NULL DEFAULT 0,
    UmG VARCHAR(3) NOT NULL DEFAULT '',
    UmKg VARCHAR(3) NOT NULL DEFAULT '',
    UmLt VARCHAR(3) NOT NULL DEFAULT '',
    UmPcs VARCHAR(3) NOT NULL DEFAULT '',
    DSianProd INT NOT NULL DEFAULT 0,
    DSianTest INT NOT NULL DEFAULT 0
);
-- The stock check of one run (HostId): this system's stock per depot and item (QtEsiPlus) beside
-- the registry's (QtEsiReWiDe), matched by the depot's ICQRF code and the item code.
CREATE TABLE IF NOT EXISTS GiacenzeReWiDe (
    HostId CHAR(12) NOT NULL,
    CodICQRF VARCHAR(8) NOT NULL DEFAULT '',
    JDep VARCHAR(4) NOT NULL DEFAULT '',
    DesDep VARCHAR(50) NOT NULL DEFAULT '',
    Ca VARCHAR(30) NOT NULL DEFAULT '' COLLATE NOCASE,
    DesArt VARCHAR(100) NOT NULL DEFAULT '',
    Um VARCHAR(3) NOT NULL DEFAULT '',
    QtEsiPlus DECIMAL(18,5) NOT NULL DEFAULT 0,
    QtEsiReWiDe DECIMAL(18,5) NOT NULL DEFAULT 0
);
