-- sp_GetDecimali @TpDecimali, @JDecimali, @NDecimali OUTPUT: the decimals for a kind and a code
-- (table Decimali, schema/company/003_GoMailReport.sql), 0 when none is set.
SELECT COALESCE((SELECT NDecimali FROM Decimali
                 WHERE TpDecimali = TRIM(@TpDecimali) AND JDecimali = TRIM(@JDecimali)), 0) AS "@NDecimali";
