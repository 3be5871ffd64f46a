-- 012 GoPlusService (background print): removes queue row @SpoolId once handled.
DELETE FROM DocSbp WHERE SpoolId = @SpoolId;
