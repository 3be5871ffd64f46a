-- 007 GoPlusCertificati: the lots (serial codes) of row @RigaId, the expiry date as dd/mm/yyyy.
SELECT YLotto, TpLotto,
       printf('%02d/%02d/%04d', DScadenza1 % 100, DScadenza1 / 100 % 100, DScadenza1 / 10000) AS DScadenza1
FROM DocRigLotti
WHERE RigaId = @RigaId
ORDER BY YLotto;
