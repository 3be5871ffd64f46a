-- 012 GoPlusService: the company's ParamAcc settings (no row: the job has nothing to do).
SELECT * FROM ParamAcc;
