-- 012 GoPlusService: the company's ParamScr settings (no row: the job has nothing to do).
SELECT * FROM ParamScr;
