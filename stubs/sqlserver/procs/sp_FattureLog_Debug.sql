-- sp_FattureLog_Debug @DLog: the errors logged (CodErrore not 0) from day @DLog (yyyyMMdd) on.
-- PARAMS: @DLog
SELECT DLog, TLog, DesLog FROM FattureLog WHERE CodErrore <> 0 AND DLog >= @DLog ORDER BY LogId;
