-- 012 GoPlusService: @ExecJob = 1 when WMS job @TpJob is inside its window now (hhmmss) and has
-- not run today (yyyymmdd); the job is marked as run today.
SELECT EXISTS (SELECT 1 FROM ModulaWmsJobs WHERE TpJob = @TpJob AND @TimeNow BETWEEN TExecIni AND TExecFin AND DLastExec < @DateNow) AS "@ExecJob";
UPDATE ModulaWmsJobs SET DLastExec = @DateNow WHERE TpJob = @TpJob AND @TimeNow BETWEEN TExecIni AND TExecFin AND DLastExec < @DateNow;
