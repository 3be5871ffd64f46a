-- 012 GoPlusService (customs): locks the exchange with the customs services after error @ErroreWs.
UPDATE ParamAcc SET LockedWs = 1, ErroreWs = @ErroreWs;
