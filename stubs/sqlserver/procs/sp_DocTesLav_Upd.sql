-- Updates a work-order row (010 CaldaNex, and the machine drivers of 012): the row is RigaId,
-- or when RigaId is 0 / not sent the row of lot YLotto (on machine JMacOpe when given).
-- -1 (numbers), '' (texts) and parameters not sent leave a value as it is.
UPDATE DocTesLav
SET    DInvio   = CASE WHEN IFNULL(@DInvio, -1)  = -1 THEN DInvio  ELSE @DInvio  END,
       PInvio   = CASE WHEN IFNULL(@PInvio, -1)  = -1 THEN PInvio  ELSE @PInvio  END,
       Ca       = CASE WHEN IFNULL(@Ca, '')      = '' THEN Ca      ELSE @Ca      END,
       YLotto   = CASE WHEN IFNULL(@YLotto, '')  = '' THEN YLotto  ELSE @YLotto  END,
       QtProd   = CASE WHEN IFNULL(@QtProd, -1)  = -1 THEN QtProd  ELSE @QtProd  END,
       DInizio  = CASE WHEN IFNULL(@DInizio, -1) = -1 THEN DInizio ELSE @DInizio END,
       TInizio  = CASE WHEN IFNULL(@TInizio, -1) = -1 THEN TInizio ELSE @TInizio END,
       DFine    = CASE WHEN IFNULL(@DFine, -1)   = -1 THEN DFine   ELSE @DFine   END,
       TFine    = CASE WHEN IFNULL(@TFine, -1)   = -1 THEN TFine   ELSE @TFine   END,
       DesStato = IFNULL(@DesStato, DesStato)
WHERE  (   (IFNULL(@RigaId, 0) <> 0 AND RigaId = @RigaId)
        OR (IFNULL(@RigaId, 0) = 0 AND IFNULL(@YLotto, '') <> '' AND YLotto = @YLotto
            AND (IFNULL(@JMacOpe, '') = '' OR JMacOpe = @JMacOpe)))
AND    (IFNULL(@DocId, 0) = 0 OR DocId = @DocId);
