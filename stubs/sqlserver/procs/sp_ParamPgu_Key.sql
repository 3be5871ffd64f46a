-- 012 GoPlusService: the company's ParamPgu settings (no row: the job has nothing to do).
SELECT * FROM ParamPgu;
