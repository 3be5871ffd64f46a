-- 012 GoPlusService (ReWiDe): queue row @SyncId has reached the registry.
DELETE FROM ReWiDeSync WHERE SyncId = @SyncId;
