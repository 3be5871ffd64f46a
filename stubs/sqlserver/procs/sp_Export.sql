-- 012 GoPlusService (Production Manager database): the export to Production Manager, in its
-- plainest form: the run is recorded.
INSERT INTO PmSyncLog (Procedura, DataOra) VALUES ('sp_Export', datetime('now', 'localtime'));
