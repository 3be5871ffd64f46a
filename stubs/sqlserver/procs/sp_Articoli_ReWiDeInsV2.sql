-- 012 GoPlusService (ReWiDe): a product of the registry becomes (or updates) the item with code
-- @CodProdottoGes, or @CodProdotto when that is empty.
INSERT INTO Articoli (Ca, DesArt) SELECT COALESCE(NULLIF(@CodProdottoGes, ''), @CodProdotto), @DesProdotto1
WHERE NOT EXISTS (SELECT 1 FROM Articoli WHERE Ca = COALESCE(NULLIF(@CodProdottoGes, ''), @CodProdotto));
UPDATE Articoli SET DesArt = @DesProdotto1, DesSup = IFNULL(@DesProdotto2, ''), Um = @UmMaga, CodCategoria = @CodCategoria,
       CodClassificazione = @CodClassificazione, CodStatoFisico = @CodStatoFisico, CodCapacita = @CodCapacita, CodColore = @CodColore,
       Annata = @CodAnnata, CodZonaViticola = @CodZonaViticola, CodDopIgp = @CodDopIgp, AttoCert = @AttoCert, NCertificato = @NumCertDOP,
       DCertificato = @DataCertDOP, TpLotto = CASE WHEN @Lotti THEN 'T' ELSE 'N' END, CodPraticaEno = @CodPraticaEno,
       Gradazione = @Gradazione, ProdottoRwdId = @ProdottoId
WHERE Ca = COALESCE(NULLIF(@CodProdottoGes, ''), @CodProdotto);
