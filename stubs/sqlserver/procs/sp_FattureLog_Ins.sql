-- sp_FattureLog_Ins @TpLog, @FatturaId, @CodErrore, @DLog, @TLog, @DesLog: one line of the e-invoicing log.
INSERT INTO FattureLog (TpLog, FatturaId, CodErrore, DLog, TLog, DesLog)
VALUES (@TpLog, @FatturaId, @CodErrore, @DLog, @TLog, IFNULL(@DesLog, ''));
