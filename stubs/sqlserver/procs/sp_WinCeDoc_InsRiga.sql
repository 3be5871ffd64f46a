-- 013 PlusCE: saves a row of the document being entered: a new document (next number of the year for the entry's TpDoc/JSeqDoc) when @DocIdIn is 0, a new row when @RigaId is 0 (else that row is rewritten); returns the document, its totals and the time.

INSERT INTO DocTes (HostId, AppId, Anno, TpDoc, JSeqDoc, YDoc, DDoc, YDdt, DDdt, DocRifId, JCauMaga, JDepPri,
                    TpConto, JConto, TpContoDest, JContoDest, JRecapito, JValuta, JListino, JIva)
SELECT @HostId, @AppId, @DDoc / 10000, a.TpDoc, a.JSeqDoc,
       COALESCE((SELECT MAX(YDoc) FROM DocTes d WHERE d.Anno = @DDoc / 10000 AND d.TpDoc = a.TpDoc AND d.JSeqDoc = a.JSeqDoc), 0) + 1,
       @DDoc, COALESCE(@YDdt, ''), COALESCE(@DDdt, 0), COALESCE(@DocRifId, 0), COALESCE(@JCauMaga, ''), COALESCE(@JDepPri, ''),
       COALESCE(@TpConto, 'N'), COALESCE(@JConto, 0), COALESCE(@TpContoDest, 'N'), COALESCE(@JContoDest, 0), COALESCE(@JRecapito, 0),
       COALESCE(@JValuta, ''), COALESCE(@JListino, ''), COALESCE(@JIva, '')
FROM WinCeTerminaliApp a WHERE a.AppId = @AppId AND COALESCE(@DocIdIn, 0) = 0;
UPDATE DocRig SET QtEvaso = QtEvaso + @Qt - COALESCE((SELECT r.Qt FROM DocRig r WHERE r.RigaId = @RigaId), 0),
       Evaso = CASE WHEN QtEvaso + @Qt - COALESCE((SELECT r.Qt FROM DocRig r WHERE r.RigaId = @RigaId), 0) >= Qt THEN 'S' ELSE 'N' END WHERE RigaId = @RigaRifId AND COALESCE(@RigaRifId, 0) > 0;
UPDATE DocRig SET RigaRifId = @RigaRifId, CaId = @CaId, VarId = @VarId, DesArt = @DesArt, Um = @Um, YLotto = @YLotto,
       DScadenza = @DScadenza, Qt = @Qt, PzOff = @PzOff, JImballoPck = @JImballoPck,
       PzNetto = COALESCE((SELECT Pz FROM Listini l WHERE l.JValuta = @JValuta AND l.JListino = @JListino AND l.CaId = @CaId AND l.DValidita <= @DDoc ORDER BY DValidita DESC LIMIT 1), PzNetto),
       ATotale = Qt * PzNetto
WHERE RigaId = @RigaId AND COALESCE(@RigaId, 0) <> 0;
INSERT INTO DocRig (DocId, RigaRifId, JDep, CaId, VarId, Ca, DesArt, Um, TpLotto, YLotto, DScadenza, Qt, PzNetto, ATotale,
                    PesoLordo, PesoNetto, PzOff, JImballoPck)
SELECT COALESCE(NULLIF(@DocIdIn, 0), (SELECT MAX(DocId) FROM DocTes WHERE HostId = @HostId AND Confermato = 0)), COALESCE(@RigaRifId, 0), COALESCE(@JDepPri, ''), @CaId, COALESCE(@VarId, 0), COALESCE(a.Ca, ''), COALESCE(@DesArt, ''),
       COALESCE(@Um, ''), COALESCE(a.TpLotto, ''), COALESCE(@YLotto, ''), COALESCE(@DScadenza, 0), @Qt, p.Pz, @Qt * p.Pz,
       COALESCE(a.PesoLordo, 0), COALESCE(a.PesoNetto, 0), COALESCE(@PzOff, 0), COALESCE(@JImballoPck, '')
FROM (SELECT COALESCE((SELECT Pz FROM Listini l WHERE l.JValuta = @JValuta AND l.JListino = @JListino AND l.CaId = @CaId
                       AND l.VarId = COALESCE(@VarId, 0) AND l.DValidita <= @DDoc ORDER BY DValidita DESC LIMIT 1), 0) AS Pz) p
LEFT JOIN Articoli a ON a.CaId = @CaId
WHERE COALESCE(@RigaId, 0) = 0;
SELECT d.DocId AS "@DocId", d.Anno AS "@Anno", d.YDoc AS "@YDoc",
       CAST(strftime('%Y%m%d', 'now', 'localtime') AS INTEGER) AS "@DateNow", strftime('%H:%M', 'now', 'localtime') AS "@TimeNow",
       (SELECT COALESCE(SUM(Qt), 0) FROM DocRig WHERE DocId = d.DocId) AS "@TotQt",
       (SELECT COALESCE(SUM(ATotale), 0) FROM DocRig WHERE DocId = d.DocId) AS "@TotImporto",
       (SELECT COUNT(*) FROM DocRig WHERE DocId = d.DocId) AS "@TotRighe",
       d.Colli AS "@TotColli",
       (SELECT COALESCE(SUM(PesoLordo * Qt), 0) FROM DocRig WHERE DocId = d.DocId) AS "@TotPesoLordo",
       (SELECT COALESCE(SUM(PesoNetto * Qt), 0) FROM DocRig WHERE DocId = d.DocId) AS "@TotPesoNetto",
       0 AS "@RigaIdNext",
       COALESCE((SELECT Qt - QtEvaso FROM DocRig WHERE RigaId = @RigaRifId), 0) AS "@QtResiduo"
FROM DocTes d WHERE d.DocId = COALESCE(NULLIF(@DocIdIn, 0), (SELECT MAX(DocId) FROM DocTes WHERE HostId = @HostId AND Confermato = 0));
