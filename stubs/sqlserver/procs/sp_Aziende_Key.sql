-- 012 GoPlusService: company @Azienda of Plus.Aziende.
SELECT * FROM Aziende WHERE Azienda = @Azienda;
