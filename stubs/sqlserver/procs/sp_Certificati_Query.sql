-- 007 GoPlusCertificati: the rows of document @DocId whose item needs a certificate, with the
-- document, customer, order, item and certificate-type data the certificate is made of.
SELECT r.DocId, r.RigaId, r.Riga, t.YDoc, t.JSeqDoc, t.DDoc,
       t.RagSoc, t.Indirizzo, t.Cap, t.Citta, t.Provincia,
       r.Ca, r.CaExt, a.DesArt, a.DesArtEN, r.Um, r.Qt,
       r.RifOrd, r.DRifOrd, r.NumItemPA, r.YDocOcl, r.DDocOcl,
       a.Nomenclatura, a.Origine, COALESCE(n.DesTab, '') AS DesOrigine, r.Allegati,
       c.TpCertificato, c.DesCertificato, c.TpFile, c.FileOrigine, c.FileCertificato,
       c.PathCertificato, c.PathAllegati, c.TpAllCertificato
FROM DocRig r
JOIN DocTes t ON t.DocId = r.DocId
JOIN Articoli a ON a.Ca = r.Ca
JOIN Certificati c ON c.TpCertificato = a.TpCertificato
LEFT JOIN TabDes n ON n.TpTab = 'NAZ' AND n.JTab = a.Origine
WHERE r.DocId = @DocId
ORDER BY r.Riga;
