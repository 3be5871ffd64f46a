-- 012 GoPlusService: the company's ParamFat settings (no row: the job has nothing to do).
SELECT * FROM ParamFat;
