-- 012 GoPlusService: the company's ParamSca settings (no row: the job has nothing to do).
SELECT * FROM ParamSca;
