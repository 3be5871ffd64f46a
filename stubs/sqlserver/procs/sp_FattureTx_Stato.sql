-- sp_FattureTx_Stato @FatturaId: works out the state an invoice to send has reached. A new one
-- (0) goes to PDF printing (1) when it wants a PDF (GeneraPdf 1); one whose PDF is checked, or
-- given up (GeneraPdf 0), goes on to signing (3), or is ready to send (4) when not signed (TpFirma N).
UPDATE FattureTx SET Stato = CASE WHEN Stato = 0 AND GeneraPdf = 1 THEN 1 WHEN TpFirma = 'N' THEN 4 ELSE 3 END
WHERE FatturaId = @FatturaId AND Stato IN (0, 1, 2);
