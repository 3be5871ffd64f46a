-- 012 GoPlusService: the financial year holding day @DOggi (yyyymmdd).
SELECT * FROM Esercizi WHERE @DOggi BETWEEN DInizio AND DFine;
