-- 012 GoPlusService (DAA import): the header of a DAA for the customer with VAT number
-- @PartitaIva, numbered on in sequence 'DAA' of the year of @DFat (today's year when 0);
-- @DocId/@Anno/@JSeqDoc/@YDoc = the new document, @DocId 0 when no customer has that VAT number.
INSERT INTO DaaTes (Anno, JSeqDoc, YDoc, TpConto, JConto, JValuta, PartitaIva, PartitaIvaVettore, YFat, DFat, DSpedizione, OraSpedizione, Targa)
SELECT a.Anno, 'DAA', IFNULL((SELECT MAX(YDoc) FROM DaaTes WHERE Anno = a.Anno AND JSeqDoc = 'DAA'), 0) + 1, 'C', c.JConto, @JValuta,
       @PartitaIva, @PartitaIvaVettore, @YFat, @DFat, @DSpedizione, @OraSpedizione, @Targa
FROM (SELECT CASE WHEN IFNULL(@DFat, 0) > 0 THEN @DFat / 10000 ELSE CAST(strftime('%Y', 'now', 'localtime') AS INT) END AS Anno) a
INNER JOIN (SELECT JConto FROM CliFor WHERE TpConto = 'C' AND PartitaIva = @PartitaIva AND IFNULL(@PartitaIva, '') <> '' LIMIT 1) c;
SELECT CASE WHEN changes() > 0 THEN last_insert_rowid() ELSE 0 END AS "@DocId",
       IFNULL((SELECT Anno FROM DaaTes WHERE DocId = last_insert_rowid() AND changes() > 0), 0) AS "@Anno",
       IFNULL((SELECT JSeqDoc FROM DaaTes WHERE DocId = last_insert_rowid() AND changes() > 0), '') AS "@JSeqDoc",
       IFNULL((SELECT YDoc FROM DaaTes WHERE DocId = last_insert_rowid() AND changes() > 0), 0) AS "@YDoc";
