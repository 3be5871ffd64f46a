-- 012 GoPlusService: the company's ParamEdi settings (no row: the job has nothing to do).
SELECT * FROM ParamEdi;
