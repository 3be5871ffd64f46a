-- 013 PlusCE: rows of document @DocId whose quantity differs from the picking row @DocSpeId refers to.
SELECT r.RigaId, r.Ca, r.DesArt, r.Qt, o.Qt - o.QtEvaso AS "QtRes [DECIMAL]" FROM DocRig r JOIN DocRig o ON o.RigaId = r.RigaRifId
WHERE r.DocId = @DocId AND o.DocId = @DocSpeId AND r.Qt <> o.Qt - o.QtEvaso;
