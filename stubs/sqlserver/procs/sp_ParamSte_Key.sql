-- 012 GoPlusService: the company's ParamSte settings (no row: the job has nothing to do).
SELECT * FROM ParamSte;
