-- 013 PlusCE: an 8-character id for this terminal session (the program appends 4 more).
SELECT upper(hex(randomblob(4))) AS "@HostId";
