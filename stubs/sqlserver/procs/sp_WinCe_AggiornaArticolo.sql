-- 013 PlusCE: writes location, WMS and stock levels of item @CaId.
UPDATE Articoli SET JUbiArt = COALESCE(@JUbiArt, ''), WmsUdc = COALESCE(@WmsUdc, ''), WmsPos = COALESCE(@WmsPos, ''),
       ScortaMin = COALESCE(@ScortaMin, 0), ScortaMax = COALESCE(@ScortaMax, 0), ScortaSic = COALESCE(@ScortaSic, 0)
WHERE CaId = @CaId;
