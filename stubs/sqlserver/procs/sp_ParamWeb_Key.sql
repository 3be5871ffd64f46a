-- 012 GoPlusService: the company's ParamWeb settings (no row: the job has nothing to do).
SELECT * FROM ParamWeb;
