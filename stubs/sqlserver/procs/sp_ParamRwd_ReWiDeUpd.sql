-- 012 GoPlusService (ReWiDe): the registry's SIAN dates (real and test).
UPDATE ParamRwd SET DSianProd = @DSianProd, DSianTest = @DSianTest;
