-- 012 GoPlusService: the company's ParamRwd settings (no row: the job has nothing to do).
SELECT * FROM ParamRwd;
