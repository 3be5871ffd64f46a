-- 012 GoPlusService: the company's ParamCom settings (no row: the job has nothing to do).
SELECT * FROM ParamCom;
