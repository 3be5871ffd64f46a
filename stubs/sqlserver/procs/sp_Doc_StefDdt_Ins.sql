-- 012 GoPlusService (STEF): one line of a carrier's delivery note @YDdt of @DDdt, shipping row
-- @RigaOrd of customer order @AnnoOrd/@YDocOrd (TpDoc 'OCL'). The note is a document 'DDT' in
-- the sequence ParamSte.JSeqDocDdt (made by its first line, for the order's customer unless
-- @JConto is given); the line becomes a row of it and is delivered on the order row.
-- @DocId = the note, @DocRifId = the order (0 when not found).
INSERT INTO DocTes (TpDoc, Anno, JSeqDoc, YDoc, DDoc, YDdt, DDdt, TpConto, JConto, JRecapito)
SELECT 'DDT', @DDdt / 10000, (SELECT JSeqDocDdt FROM ParamSte LIMIT 1),
       (SELECT IFNULL(MAX(YDoc), 0) + 1 FROM DocTes WHERE TpDoc = 'DDT' AND Anno = @DDdt / 10000),
       @DDdt, @YDdt, @DDdt, @TpConto,
       CASE WHEN IFNULL(@JConto, 0) <> 0 THEN @JConto ELSE IFNULL((SELECT JConto FROM DocTes WHERE TpDoc = 'OCL' AND Anno = @AnnoOrd AND YDoc = @YDocOrd), 0) END,
       IFNULL(@JRecapito, 0)
WHERE  NOT EXISTS (SELECT 1 FROM DocTes WHERE TpDoc = 'DDT' AND YDdt = @YDdt AND DDdt = @DDdt);
INSERT INTO DocRig (DocId, Riga, CaId, DesArt, Um, Pezzi, YLotto, DScadenza)
SELECT D.DocId, (SELECT IFNULL(MAX(Riga), 0) + 1 FROM DocRig WHERE DocId = D.DocId),
       IFNULL(A.CaId, 0), IFNULL(A.DesArt, ''), @Um, @Qt, @YLotto, @DScadenza
FROM   DocTes D LEFT JOIN Articoli A ON A.Ca = @Ca
WHERE  D.TpDoc = 'DDT' AND D.YDdt = @YDdt AND D.DDdt = @DDdt;
UPDATE DocRig SET PezziEvaso = PezziEvaso + @Qt
WHERE  Riga = @RigaOrd AND DocId = (SELECT DocId FROM DocTes WHERE TpDoc = 'OCL' AND Anno = @AnnoOrd AND YDoc = @YDocOrd);
SELECT (SELECT DocId FROM DocTes WHERE TpDoc = 'DDT' AND YDdt = @YDdt AND DDdt = @DDdt) AS "@DocId",
       IFNULL((SELECT DocId FROM DocTes WHERE TpDoc = 'OCL' AND Anno = @AnnoOrd AND YDoc = @YDocOrd), 0) AS "@DocRifId";
