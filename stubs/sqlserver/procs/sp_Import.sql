-- 012 GoPlusService (Production Manager database): the import from Production Manager, in its
-- plainest form: the run is recorded.
INSERT INTO PmSyncLog (Procedura, DataOra) VALUES ('sp_Import', datetime('now', 'localtime'));
