-- 012 GoPlusService (machine driver 04): registers program file @FilePrg of machine @JTab (a file
-- already registered takes the new code and name).
INSERT OR REPLACE INTO MacchineOpePrg (JTab, CodPrg, NomePrg, FilePrg) VALUES (@JTab, @CodPrg, @NomePrg, @FilePrg);
