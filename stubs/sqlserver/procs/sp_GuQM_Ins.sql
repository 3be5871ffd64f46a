-- 012 GoPlusService (machining records): stores record @FileIndexXml of file @FileXml once;
-- @Inserted is 1 when it was new.
INSERT OR IGNORE INTO GuQM (FileXml, FileIndexXml, Kind, Origin, Comment, TaskId, StationId, DurationUnit, Duration, PartCounter, RecordDate, RecordTime, Program)
VALUES (@FileXml, @FileIndexXml, @Kind, @Origin, @Comment, @TaskId, @StationId, @DurationUnit, @Duration, @PartCounter, @RecordDate, @RecordTime, @Program);
SELECT changes() AS "@Inserted";
