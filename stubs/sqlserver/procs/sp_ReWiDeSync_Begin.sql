-- 012 GoPlusService (ReWiDe): before a run, queue rows whose item no longer exists are dropped
-- (nothing left to send for them).
DELETE FROM ReWiDeSync WHERE OpItem = 'I' AND (
       (TpItem = 'A' AND NOT EXISTS (SELECT 1 FROM Articoli WHERE CaId = ReWiDeSync.IdItem))
    OR (TpItem IN ('D', 'V') AND NOT EXISTS (SELECT 1 FROM DocTes WHERE DocId = ReWiDeSync.IdItem)));
