-- 012 GoPlusService (background print): drops the queue rows marked in error.
DELETE FROM DocSbp WHERE Errore = 1;
