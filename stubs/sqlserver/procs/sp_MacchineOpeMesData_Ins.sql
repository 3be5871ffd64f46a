-- 010 CaldaNex: one reading of a machine node/topic.
INSERT INTO MacchineOpeMesData (JTab, NodeId, MesDate, MesTime, MesValue, MesValueDate, MesValueTime)
VALUES (@JTab, @NodeId, @MesDate, @MesTime, @MesValue, @MesValueDate, @MesValueTime);
