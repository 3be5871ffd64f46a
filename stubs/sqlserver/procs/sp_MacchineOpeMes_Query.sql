-- 010 CaldaNex: the nodes/topics read from machine @JTab.
SELECT NodeId FROM MacchineOpeMes WHERE JTab = @JTab ORDER BY NodeId;
