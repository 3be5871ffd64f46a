-- 012 GoPlusService (EDI orders): a row of order @DocId for the item with EAN @CodEanCU or
-- @CodEanTU (none found: a row with the customer's code only), quantity @QtEdi, the item's sale
-- price; the EDI price is kept in Matricola. @RigaId = the new row.
INSERT INTO DocRig (DocId, CaId, Ca, CaExt, DesArt, Um, Qt, PzNetto, Matricola, Note)
SELECT @DocId, IFNULL(a.CaId, 0), IFNULL(a.Ca, ''), @CodDisTU, IFNULL(a.DesArt, ''), @UmQtEdi, @QtEdi,
       IFNULL(a.PzVendita, @PzEdi), CAST(@PzEdi AS TEXT), IFNULL(@Note, '')
FROM (SELECT 1) LEFT JOIN Articoli a ON a.CaId = (SELECT CaId FROM Articoli WHERE CodEan <> '' AND CodEan IN (@CodEanCU, @CodEanTU) LIMIT 1);
SELECT last_insert_rowid() AS "@RigaId";
