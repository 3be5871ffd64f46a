-- 012 GoPlusService (customs): what environment @TpAmbiente has to do now: files to send
-- (@InviaFiles, not while the exchange is locked), outcomes to load (@CaricaFiles), outcomes not
-- yet reported (@InviaReport).
SELECT EXISTS (SELECT 1 FROM DoganeTes WHERE TpAmbiente = @TpAmbiente AND Stato = 0) AND NOT EXISTS (SELECT 1 FROM ParamAcc WHERE LockedWs = 1) AS "@InviaFiles",
       EXISTS (SELECT 1 FROM DoganeTes WHERE TpAmbiente = @TpAmbiente AND Stato = 1) AS "@CaricaFiles",
       EXISTS (SELECT 1 FROM DoganeTes WHERE TpAmbiente = @TpAmbiente AND Stato = 2 AND Riportato = 0) AS "@InviaReport";
