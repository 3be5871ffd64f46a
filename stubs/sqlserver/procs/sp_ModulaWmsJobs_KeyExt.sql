-- 012 GoPlusService: the mail settings of WMS job @TpJob.
SELECT * FROM ModulaWmsJobs WHERE TpJob = @TpJob;
