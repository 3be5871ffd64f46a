-- 012 GoPlusService: check 09, run by GoPlusServiceApp for user @Utente: documents with
-- no lines, written for host @HostId.
INSERT INTO CheckErrors (HostId, DesErrore)
SELECT @HostId, 'Documento ' || TpDoc || ' ' || Anno || '/' || JSeqDoc || '/' || YDoc || ' senza righe'
FROM DocTes WHERE NOT EXISTS (SELECT 1 FROM DocRig WHERE DocRig.DocId = DocTes.DocId);
