-- 010 CaldaNex: the values still to write down to the OPC UA machine @JTab (work-order row not finished).
SELECT W.JMacOpe, W.NodeId, W.VarValue, W.RigaId
FROM   MacchineOpeDrv04Write W
INNER  JOIN DocTesLav D ON D.RigaId = W.RigaId
WHERE  W.JMacOpe = @JTab AND IFNULL(D.DFine, 0) = 0
ORDER BY W.RigaId, W.NodeId;
