-- The company's general parameters (company database).
SELECT * FROM ParamGen;
