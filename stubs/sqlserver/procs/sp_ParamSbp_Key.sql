-- 012 GoPlusService: the company's ParamSbp settings (no row: the job has nothing to do).
SELECT * FROM ParamSbp;
