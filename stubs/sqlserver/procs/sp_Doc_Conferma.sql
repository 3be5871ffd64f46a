-- 012 GoPlusService: confirms document @DocId.
UPDATE DocTes SET Confermato = 1 WHERE DocId = @DocId;
