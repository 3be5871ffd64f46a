-- 013 PlusCE: @Result 1 when @Qt on row @RigaId would fulfil more than order row @RigaOrdId still has open.
SELECT COALESCE((SELECT o.QtEvaso - COALESCE((SELECT Qt FROM DocRig WHERE RigaId = @RigaId), 0) + @Qt > o.Qt FROM DocRig o WHERE o.RigaId = @RigaOrdId), 0) AS "@Result";
