-- 010 CaldaNex: machines (TabDes 'MAO' names them), their MQTT (driver 03) and OPC UA (driver 04)
-- settings, the nodes/topics read from each (MacchineOpeMes), the readings stored
-- (MacchineOpeMesData), the values to write down to OPC UA machines for a work-order row
-- (MacchineOpeDrv04Write, pending while the DocTesLav row has no DFine).
CREATE TABLE IF NOT EXISTS TabDes (
    TpTab VARCHAR(3) COLLATE NOCASE,
    JTab VARCHAR(4) COLLATE NOCASE,
    DesTab VARCHAR(50),
    PRIMARY KEY (TpTab, JTab)
);
CREATE TABLE IF NOT EXISTS MacchineOpe (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    TpDriver VARCHAR(2)
);
CREATE TABLE IF NOT EXISTS MacchineOpeDrv03 (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    BrokerHost VARCHAR(100),
    BrokerPort INT,
    MachineId VARCHAR(50),
    MachineType VARCHAR(2),
    ClientId VARCHAR(50),
    Restart BIT
);
CREATE TABLE IF NOT EXISTS MacchineOpeDrv04 (
    JTab VARCHAR(4) COLLATE NOCASE PRIMARY KEY,
    EndpointUrl VARCHAR(300),
    SecurityMode VARCHAR(1),
    SecurityPolicy VARCHAR(1),
    CertificateSize VARCHAR(1),
    MachineId VARCHAR(50),
    MachineType VARCHAR(2),
    IdUserName VARCHAR(50),
    IdPassword VARCHAR(50),
    Restart BIT
);
CREATE TABLE IF NOT EXISTS MacchineOpeMes (
    JTab VARCHAR(4) COLLATE NOCASE,
    NodeId VARCHAR(300),
    PRIMARY KEY (JTab, NodeId)
);
CREATE TABLE IF NOT EXISTS MacchineOpeMesData (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    JTab VARCHAR(4) COLLATE NOCASE,
    NodeId VARCHAR(300),
    MesDate INT,
    MesTime INT,
    MesValue VARCHAR(150),
    MesValueDate INT,
    MesValueTime INT
);
CREATE TABLE IF NOT EXISTS MacchineOpeDrv04Write (
    RigaId INT,
    JMacOpe VARCHAR(4) COLLATE NOCASE,
    NodeId VARCHAR(300),
    VarValue VARCHAR(150)
);
CREATE TABLE IF NOT EXISTS DocTesLav (
    RigaId INT PRIMARY KEY,
    DocId INT,
    JMacOpe VARCHAR(4) COLLATE NOCASE,
    DInvio INT,
    PInvio SMALLINT,
    Ca VARCHAR(30),
    YLotto VARCHAR(30),
    QtProd DECIMAL(18,5),
    DInizio INT,
    TInizio INT,
    DFine INT,
    TFine INT,
    DesStato VARCHAR(50)
);
