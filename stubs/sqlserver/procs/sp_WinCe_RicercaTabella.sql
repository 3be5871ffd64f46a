-- 013 PlusCE: the description shown beside a field: @TableName with its key in @Value1..@Value6; @Cancel 1 when not found.
SELECT COALESCE(d, '') AS "@Text", d IS NULL AS "@Cancel" FROM (SELECT CASE @TableName
    WHEN 'TabDes' THEN (SELECT DesTab FROM TabDes WHERE TpTab = @Value1 AND JTab = @Value2)
    WHEN 'CliFor' THEN (SELECT RagSoc FROM CliFor WHERE TpConto = @Value1 AND JConto = CAST(@Value2 AS INTEGER))
    WHEN 'Recapiti' THEN (SELECT RagSoc FROM Recapiti WHERE TpConto = @Value1 AND JConto = CAST(@Value2 AS INTEGER) AND JRecapito = CAST(@Value3 AS INTEGER))
    WHEN 'Commesse' THEN (SELECT DesCommessa FROM Commesse WHERE AnnoCommessa = CAST(@Value1 AS INTEGER) AND JSeqCommessa = @Value2 AND YCommessa = CAST(@Value3 AS INTEGER))
    WHEN 'Articoli' THEN (SELECT DesArt FROM Articoli WHERE Ca = @Value1)
    WHEN 'DocTes' THEN (SELECT TpDoc || '/' || JSeqDoc || '/' || YDoc FROM DocTes WHERE Anno = CAST(@Value1 AS INTEGER) AND TpDoc = @Value2 AND JSeqDoc = @Value3 AND YDoc = CAST(@Value4 AS INTEGER))
    WHEN 'DepVan' THEN (SELECT DesVano FROM DepVan WHERE JDep = @Value1 AND JVano = @Value2)
  END AS d);
