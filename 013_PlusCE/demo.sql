-- 013 PlusCE: a small company (database AZ01 of the SQL Server stand-in) for the README start and
-- the tests: terminal T01 with one menu entry per screen, two customers, two items with stock,
-- prices and a barcode, and an open customer order. Print server: 127.0.0.1:1400.
INSERT INTO ParamWce (KeyTab, ServerAddress, ServerPort, NDecQt, NDecPrv, PathAggiornamenti) VALUES (0, '127.0.0.1', 1400, 2, 2, '');
INSERT INTO WinCeTerminali (JTab, DesTerminale, Azienda, Utente, JUtilizzatore) VALUES ('T01', 'Terminale 1', 'AZ1', 'CE1', 'OP1');
INSERT INTO WinCeTerminaliApp (AppId, Ordine, TpApp, JTab, DesMenu, TpDoc, JSeqDoc, JCauMaga, TpDocRif, JSeqDocRif, JDep,
    StYDoc, StDDoc, StJCauMaga, StAnnoDocRif, StJSeqDocRif, StYDocRif, StJDepPri, StJConto, StJRecapito, StJValuta, StJListino,
    StYDocRifRiga, StDesArt, StYLotto, StDScadenza, StQt, StQtEsi, StPzNetto, StATotale, StCmdRighe, StGrdRighe, StTotQt, StTotImporto, StTotRighe,
    StUltArtRead, StDesRecapito, StJPagamento, StColli, StNote, TpStampa, ChkQtEsi, TpMsgQtEvaso, HtDesArt, MaxCifreQt, ScanTimeout)
VALUES (1, 1, 'DOC', 'T01', 'Bolla di vendita', 'DDT', 'A', 'VEN', 'ORC', 'A', 'MAG',
    'F', 'O', 'O', 'O', 'O', 'I', 'R', 'O', 'I', 'R', 'O',
    'S', 'R', 'N', 'N', 'O', 'R', 'R', 'R', 'O', 'R', 'R', 'R', 'R',
    'R', 'I', 'I', 'I', 'I', 'I', 'N', 'N', 1, 6, 0);
INSERT INTO WinCeTerminaliApp (AppId, Ordine, TpApp, JTab, DesMenu, JDep, StDDoc, StJDep, StYLotto, StDScadenza, StQt, StDesArt, StJUbiArt, StQtEsi, StDCheckEsi)
VALUES (2, 2, 'RTE', 'T01', 'Rettifica esistenza', 'MAG', 'R', 'O', 'N', 'N', 'O', 'R', 'R', 'R', 'R');
INSERT INTO WinCeTerminaliApp (AppId, Ordine, TpApp, JTab, DesMenu, JDep, JValuta, JListino, IdBarCode, StBarCode, StIdBarCode, StCaBarCode, StDesArt, StUm, StQtCartone, StPzNetto, StNEtichette, NEtichette)
VALUES (3, 3, 'COD', 'T01', 'Codifica barcode', 'MAG', 'EUR', 'L1', 'EAN', 'O', 'O', 'R', 'R', 'R', 'I', 'O', 'O', 1);
INSERT INTO WinCeTerminaliApp (AppId, Ordine, TpApp, JTab, DesMenu, JDep, JValuta, JListino, StDesArt, StUm, StPzNetto, StNEtichette, NEtichette)
VALUES (4, 4, 'STE', 'T01', 'Stampa etichette', 'MAG', 'EUR', 'L1', 'R', 'R', 'R', 'O', 1);
INSERT INTO WinCeTerminaliApp (AppId, Ordine, TpApp, JTab, DesMenu, JDep, StDDoc, StJDep, StDesArt, StUm, StQt, StQtEsi, StQtRil, StTotQt, StCmdRighe)
VALUES (5, 5, 'INV', 'T01', 'Inventario', 'MAG', 'R', 'O', 'R', 'R', 'O', 'R', 'R', 'R', 'O');
INSERT INTO WinCeTerminaliApp (AppId, Ordine, TpApp, JTab, DesMenu, JDep, JValuta, JListino, JListino1, JListino2, StDesArt, StUm, StJUbiArt, StScortaMin, StScortaMax, StJListino1, StJListino2)
VALUES (6, 6, 'ART', 'T01', 'Dati articolo', 'MAG', 'EUR', 'L1', 'L1', 'L2', 'R', 'R', 'O', 'O', 'O', 'O', 'O');
INSERT INTO WinCeTerminaliApp (AppId, Ordine, TpApp, JTab, DesMenu) VALUES (7, 7, 'VNC', 'T01', 'Assistenza remota');
INSERT INTO WinCeTerminaliApp (AppId, Ordine, TpApp, JTab, DesMenu) VALUES (8, 8, 'ESC', 'T01', 'Esci');
INSERT INTO Sequenze (TpSeq, JSeq, JCauMaga, TpConto, JDepPri, JDepSec) VALUES ('DDT', 'A', 'VEN', 'C', 'MAG', 'MAG');
INSERT INTO CauMagazzino (JTab, TpConto, JDepPri, JDepSec, OpLotti) VALUES ('VEN', 'C', 'MAG', 'MAG', '-');
INSERT INTO TabDes (TpTab, JTab, DesTab) VALUES ('DREWCE', 'ORC', 'Ordine'), ('DREWCE', 'DDT', 'DDT'),
    ('CMADDTA', 'VEN', 'Vendita'), ('PAG', 'RB30', 'Ri.Ba. 30 gg'), ('PAG', 'RD', 'Rimessa diretta');
INSERT INTO CliFor (TpConto, JConto, RagSoc, Citta, JValuta, JListino, JPagamento) VALUES
    ('C', 1, 'Rossi Spa', 'Milano', 'EUR', 'L1', 'RB30'), ('C', 2, 'Bianchi Srl', 'Torino', 'EUR', 'L1', 'RD');
INSERT INTO Recapiti (TpConto, JConto, JRecapito, RagSoc, Indirizzo, Cap, Citta, Provincia) VALUES
    ('C', 1, 1, 'Rossi Spa - Magazzino', 'Via Roma 1', '20100', 'Milano', 'MI');
INSERT INTO Articoli (CaId, Ca, DesArt, Um, JUbiArt, ScortaMin, ScortaMax) VALUES
    (1, 'VITE6', 'Vite M6', 'PZ', 'A01', 10, 500), (2, 'DADO6', 'Dado M6', 'PZ', 'A02', 10, 500);
INSERT INTO BarCode (CaBarCode, IdBarCode, CaId, Um) VALUES ('8001234567890', 'EAN', 1, 'PZ');
INSERT INTO Esistenze (JDep, CaId, QtEsi) VALUES ('MAG', 1, 100), ('MAG', 2, 5);
INSERT INTO Listini (JValuta, JListino, CaId, DValidita, Pz) VALUES ('EUR', 'L1', 1, 20200101, 0.10), ('EUR', 'L1', 2, 20200101, 0.05),
    ('EUR', 'L2', 1, 20200101, 0.08);
INSERT INTO DepVan (JDep, JVano, DesVano) VALUES ('MAG', '', 'Magazzino'), ('MAG', 'A01', 'Scaffale A01');
INSERT INTO Commesse (AnnoCommessa, JSeqCommessa, YCommessa, JCliente, DesCommessa) VALUES (2026, 'A', 1, 1, 'Impianto Rossi');
INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc, DDoc, TpConto, JConto, JValuta, JListino, JPagamento, Confermato) VALUES (1, 'ORC', 2026, 'A', 7, 20260105, 'C', 1, 'EUR', 'L1', 'RB30', 1);
INSERT INTO DocRig (DocId, CaId, Ca, DesArt, Um, Qt, PzNetto) VALUES (1, 1, 'VITE6', 'Vite M6', 'PZ', 40, 0.10), (1, 2, 'DADO6', 'Dado M6', 'PZ', 40, 0.05);
INSERT INTO Decimali (TpDecimali, JDecimali, NDecimali) VALUES ('V', 'EUR', 2), ('P', 'EUR', 4);
