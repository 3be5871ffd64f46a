-- 012 GoPlusService (EDI orders): a new unconfirmed order header of type @TpDoc dated @DDoc, in
-- the sequence of its type, numbered on from the last of its year; @DocId = its id.
INSERT INTO DocTes (TpDoc, Anno, JSeqDoc, YDoc, DDoc, TpConto, JConto, JRecapito, JValuta, RifOrd, DRifOrd, DConsegna, Note, Confermato)
SELECT @TpDoc, @DDoc / 10000, @TpDoc,
       IFNULL((SELECT MAX(YDoc) FROM DocTes WHERE TpDoc = @TpDoc AND Anno = @DDoc / 10000), 0) + 1,
       @DDoc, @TpConto, @JConto, @JRecapito, 'EUR', @RifOrd, @DRifOrd, @DConsegna, @Note, 0;
SELECT last_insert_rowid() AS "@DocId";
