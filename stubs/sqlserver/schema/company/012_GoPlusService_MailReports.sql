-- 012 GoPlusService, mail reports: the tables and columns their queries read.
-- Dates are the ERP's integers yyyymmdd (delivery dates DConsegna too).
CREATE TABLE IF NOT EXISTS ParamGen (
    MailSmtpUser VARCHAR(3)
);
CREATE TABLE IF NOT EXISTS DocTes (
    DocId INT PRIMARY KEY,
    TpDoc VARCHAR(3) COLLATE NOCASE,
    Anno INT NOT NULL DEFAULT 0,
    JSeqDoc VARCHAR(4),
    YDoc VARCHAR(10),
    TpConto VARCHAR(1) NOT NULL DEFAULT 'C',
    JConto INT NOT NULL DEFAULT 0,
    JAgente INT NOT NULL DEFAULT 0,
    JCompilatore VARCHAR(6) NOT NULL DEFAULT '',
    DScadenza INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS DocRig (
    RigaId INTEGER PRIMARY KEY,
    DocId INT NOT NULL,
    Evaso VARCHAR(1) NOT NULL DEFAULT 'N',
    DConsegna INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS Dipendenti (
    JTab VARCHAR(6) COLLATE NOCASE PRIMARY KEY,
    EMail VARCHAR(100)
);
CREATE TABLE IF NOT EXISTS DocTes (
    DocId INT PRIMARY KEY,
    DDoc INT NOT NULL DEFAULT 0,
    JValuta VARCHAR(3) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS DocRig (
    RigaId INTEGER PRIMARY KEY,
    TpDoc VARCHAR(3) COLLATE NOCASE,
    Riga INT NOT NULL DEFAULT 0,
    DDoc INT NOT NULL DEFAULT 0,
    CaId INT NOT NULL DEFAULT 0,
    VarId INT NOT NULL DEFAULT 0,
    JDep VARCHAR(3) NOT NULL DEFAULT '',
    DesArt VARCHAR(100) NOT NULL DEFAULT '',
    Um VARCHAR(3) NOT NULL DEFAULT '',
    Qt DECIMAL(18,5) NOT NULL DEFAULT 0,
    QtEvaso DECIMAL(18,5) NOT NULL DEFAULT 0
);
-- Late-order reminders of a customer/supplier: MailOrdRit on; from MailOrdRitGgAnt days before
-- delivery (for MailOrdRitNumAnt days when set) and up to MailOrdRitGgPos days after it.
CREATE TABLE IF NOT EXISTS CliFor (
    TpConto VARCHAR(1) COLLATE NOCASE,
    JConto INT,
    MailOrdRit BIT NOT NULL DEFAULT 0,
    MailOrdRitNumAnt SMALLINT NOT NULL DEFAULT 0,
    MailOrdRitGgAnt SMALLINT NOT NULL DEFAULT 0,
    MailOrdRitGgPos SMALLINT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS Articoli (
    Ca VARCHAR(30) COLLATE NOCASE PRIMARY KEY,
    Marca VARCHAR(6) NOT NULL DEFAULT '',
    ScortaMin DECIMAL(18,5) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ArticoliContGen (
    JDep VARCHAR(3) COLLATE NOCASE,
    CaId INT,
    VarId INT NOT NULL DEFAULT 0,
    QtEsi DECIMAL(18,5) NOT NULL DEFAULT 0
);
-- Minimum stock of an item per depot (ParamGen.ScorteDeposito on).
CREATE TABLE IF NOT EXISTS ScorteDeposito (
    CaId INT,
    JDep VARCHAR(3) COLLATE NOCASE,
    ScortaMin DECIMAL(18,5) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS TabDes (
    TpTab VARCHAR(3) COLLATE NOCASE,
    JTab VARCHAR(6) COLLATE NOCASE,
    DesTab VARCHAR(50),
    PRIMARY KEY (TpTab, JTab)
);
-- Jobs with their budgets (hours of labour ABudgetMan, costs ABudgetCosti); Stato 'A'/'P' open.
CREATE TABLE IF NOT EXISTS Commesse (
    CommessaId INTEGER PRIMARY KEY,
    AnnoCommessa SMALLINT NOT NULL DEFAULT 0,
    JSeqCommessa VARCHAR(3) NOT NULL DEFAULT '',
    YCommessa INT NOT NULL DEFAULT 0,
    DCommessa INT NOT NULL DEFAULT 0,
    DesCommessa VARCHAR(50) NOT NULL DEFAULT '',
    Stato VARCHAR(1) NOT NULL DEFAULT 'A',
    ABudgetMan DECIMAL(18,5) NOT NULL DEFAULT 0,
    ABudgetCosti DECIMAL(18,5) NOT NULL DEFAULT 0
);
-- What was booked on a job (read by sp_Commessa_Totali): TpTot 10 materials, 20 outside work,
-- 30 labour (QtOre hours), 40 machines, 50 other costs, 09/90 not costs; DReg yyyymmdd.
CREATE TABLE IF NOT EXISTS CommesseMov (
    CommessaId INT NOT NULL,
    DReg INT NOT NULL DEFAULT 0,
    TpTot SMALLINT NOT NULL,
    QtOre DECIMAL(18,5) NOT NULL DEFAULT 0,
    Importo DECIMAL(18,5) NOT NULL DEFAULT 0
);
-- Supplier reminders: open (Evaso 'N') suspended (Sospeso) supplier orders, address
-- EMailOfnRit; purchase prices and document numbers of the supplier.
CREATE TABLE IF NOT EXISTS DocTes (
    DocId INT PRIMARY KEY,
    Evaso VARCHAR(1) NOT NULL DEFAULT 'N',
    Sospeso BIT NOT NULL DEFAULT 0,
    YDocExt VARCHAR(20) NOT NULL DEFAULT '',
    AnnoFat INT NOT NULL DEFAULT 0,
    JSeqFat VARCHAR(4) NOT NULL DEFAULT '',
    YFat INT NOT NULL DEFAULT 0,
    AnnoProt INT NOT NULL DEFAULT 0,
    JSeqProt VARCHAR(4) NOT NULL DEFAULT '',
    YProt INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS CliFor (
    TpConto VARCHAR(1) COLLATE NOCASE,
    JConto INT,
    EMailOfnRit VARCHAR(100) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS DocRig (
    RigaId INTEGER PRIMARY KEY,
    PzNetto DECIMAL(18,5) NOT NULL DEFAULT 0
);
-- Item data read by the reports: unit, days of pre-expiry warning of its lots, stock levels,
-- purchase and list prices.
CREATE TABLE IF NOT EXISTS Articoli (
    Ca VARCHAR(30) COLLATE NOCASE PRIMARY KEY,
    Um VARCHAR(3) NOT NULL DEFAULT '',
    GgPreScadenza SMALLINT NOT NULL DEFAULT 0,
    ScortaSic DECIMAL(18,5) NOT NULL DEFAULT 0,
    ScortaMax DECIMAL(18,5) NOT NULL DEFAULT 0,
    PzMedAcq DECIMAL(18,5) NOT NULL DEFAULT 0,
    PzUltAcq DECIMAL(18,5) NOT NULL DEFAULT 0,
    PzListino DECIMAL(18,5) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS ArticoliContGen (
    JDep VARCHAR(3) COLLATE NOCASE,
    CaId INT,
    QtOrd DECIMAL(18,5) NOT NULL DEFAULT 0,
    QtImp DECIMAL(18,5) NOT NULL DEFAULT 0
);
-- The LIFO/FIFO stock of an item on day DEsi, as the ERP's valuation computed it.
CREATE TABLE IF NOT EXISTS LifoEsistenze (
    CaId INT NOT NULL,
    DEsi INT NOT NULL DEFAULT 0,
    QtLifo DECIMAL(18,5) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS Lotti (
    CaId INT NOT NULL,
    YLotto VARCHAR(30) NOT NULL COLLATE NOCASE,
    DScadenza INT NOT NULL DEFAULT 0,
    PRIMARY KEY (CaId, YLotto)
);
CREATE TABLE IF NOT EXISTS Esistenze (
    JDep VARCHAR(4) NOT NULL COLLATE NOCASE,
    CaId INT NOT NULL,
    VarId INT NOT NULL DEFAULT 0,
    YLotto VARCHAR(30) NOT NULL DEFAULT '' COLLATE NOCASE,
    QtEsi DECIMAL(18,5) NOT NULL DEFAULT 0,
    PRIMARY KEY (JDep, CaId, VarId, YLotto)
);
CREATE TABLE IF NOT EXISTS Depositi (
    JDep VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    DesDep VARCHAR(50) NOT NULL DEFAULT ''
);
-- Web portal statistics of a customer's day.
CREATE TABLE IF NOT EXISTS CliForWebStat (
    TpConto VARCHAR(1) COLLATE NOCASE,
    JConto INT,
    DAccesso INT NOT NULL DEFAULT 0,
    OraAccesso VARCHAR(8) NOT NULL DEFAULT '',
    UserIp VARCHAR(40) NOT NULL DEFAULT '',
    NRicArt INT NOT NULL DEFAULT 0,
    NRicDdt INT NOT NULL DEFAULT 0,
    NRicFat INT NOT NULL DEFAULT 0,
    NRicOfc INT NOT NULL DEFAULT 0,
    NRicOcl INT NOT NULL DEFAULT 0,
    NInsOfc INT NOT NULL DEFAULT 0,
    NInsOcl INT NOT NULL DEFAULT 0,
    NScaAll INT NOT NULL DEFAULT 0
);
-- Time and attendance: employees (JResponsabile their manager), clockings of a
-- day (TReg hhmm, TpTimbratura 'E' in / 'U' out) and the activities declared on jobs (TAttivita
-- hhmm, JFornitore for outside work).
CREATE TABLE IF NOT EXISTS Dipendenti (
    JTab VARCHAR(6) COLLATE NOCASE PRIMARY KEY,
    DesTab VARCHAR(50) NOT NULL DEFAULT '',
    JResponsabile VARCHAR(6) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS TimeTimbrature (
    JDipendente VARCHAR(6) NOT NULL COLLATE NOCASE,
    DReg INT NOT NULL,
    TReg INT NOT NULL,
    TpTimbratura VARCHAR(1) NOT NULL DEFAULT 'E'
);
CREATE TABLE IF NOT EXISTS TimeAttivita (
    JDipendente VARCHAR(6) NOT NULL COLLATE NOCASE,
    DReg INT NOT NULL,
    JFornitore INT NOT NULL DEFAULT 0,
    CommessaId INT NOT NULL DEFAULT 0,
    TAttivita INT NOT NULL DEFAULT 0
);
-- The rows sp_TimeElabora_Crea works out for one host (HostId), read by sp_MailProc_TimePresenze.
CREATE TABLE IF NOT EXISTS TimeElabora (
    HostId VARCHAR(12) NOT NULL,
    JDipendente VARCHAR(6) NOT NULL,
    Ordine INT NOT NULL DEFAULT 0,
    TpReg VARCHAR(1) NOT NULL DEFAULT '',
    TReg VARCHAR(5) NOT NULL DEFAULT '',
    DesReg VARCHAR(20) NOT NULL DEFAULT '',
    TLavoro VARCHAR(5) NOT NULL DEFAULT '',
    MsgErrore VARCHAR(100) NOT NULL DEFAULT ''
);
-- Program errors: the checks write what they find for a host; the mail lists them.
CREATE TABLE IF NOT EXISTS CheckErrors (
    HostId VARCHAR(12) NOT NULL,
    DesErrore VARCHAR(500) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS ErroriProgramma (
    DErrore INT NOT NULL DEFAULT 0,
    Utente VARCHAR(20) NOT NULL DEFAULT '',
    DesErrore VARCHAR(500) NOT NULL DEFAULT '',
    Inviato BIT NOT NULL DEFAULT 0
);
-- Sales statistics: item department (Reparto 1-5: AFFILATURA, PRODUZIONE, PRODUZIONE
-- DIAMANTE, VENDITA, RIVESTIMENTI), class and group; the invoiced lines sp_StatGU00N_Crea takes
-- for one host (Periodo 'A' this year up to the report day, 'P' the year before).
CREATE TABLE IF NOT EXISTS Articoli (
    Ca VARCHAR(30) COLLATE NOCASE PRIMARY KEY,
    Reparto SMALLINT NOT NULL DEFAULT 0,
    JClasse VARCHAR(4) NOT NULL DEFAULT '',
    JGruppo VARCHAR(4) NOT NULL DEFAULT ''
);
CREATE TABLE IF NOT EXISTS StatGU (
    HostId VARCHAR(12) NOT NULL,
    Stat SMALLINT NOT NULL,
    Periodo VARCHAR(1) NOT NULL,
    DDoc INT NOT NULL,
    Mese SMALLINT NOT NULL,
    DPerFin INT NOT NULL,
    JConto INT NOT NULL,
    JAgente INT NOT NULL,
    Reparto SMALLINT NOT NULL,
    JClasse VARCHAR(4) NOT NULL,
    JGruppo VARCHAR(4) NOT NULL,
    Qt DECIMAL(18,5) NOT NULL,
    Val DECIMAL(18,5) NOT NULL
);
