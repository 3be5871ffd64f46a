-- 013 PlusCE: the check before posting document @DocId: a message (@TpMessaggio S/N ask, B blocks) when it has no row, else none.
SELECT CASE WHEN EXISTS (SELECT 1 FROM DocRig WHERE DocId = @DocId) THEN '' ELSE 'B' END AS "@TpMessaggio",
       CASE WHEN EXISTS (SELECT 1 FROM DocRig WHERE DocId = @DocId) THEN '' ELSE 'Documento senza righe' END AS "@DesMessaggio";
