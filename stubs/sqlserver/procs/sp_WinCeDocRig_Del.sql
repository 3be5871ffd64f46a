-- 013 PlusCE: deletes document row @RigaId.
DELETE FROM DocRig WHERE RigaId = @RigaId;
