-- sp_FattureTx_Esito @FatturaId, @IdentificativoSdI, @DRicezione, @TRicezione, @Errore, @Stato: the
-- outcome of a sent invoice. Without an error the SdI has taken it (8, a later state stays);
-- with an error the invoice takes @Stato.
UPDATE FattureTx SET IdentificativoSdI = IFNULL(@IdentificativoSdI, ''), DRicezione = @DRicezione,
    TRicezione = @TRicezione, Errore = IFNULL(@Errore, ''),
    Stato = CASE WHEN IFNULL(@Errore, '') = '' THEN MAX(Stato, 8) ELSE @Stato END
WHERE FatturaId = @FatturaId;
