-- 012 GoPlusService: the company's ParamTra settings (no row: the job has nothing to do).
SELECT * FROM ParamTra;
