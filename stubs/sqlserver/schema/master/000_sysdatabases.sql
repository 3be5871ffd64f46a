-- Master: the databases the stand-in holds (the server adds each one as it creates it).
CREATE TABLE IF NOT EXISTS sysdatabases (name NVARCHAR(128) COLLATE NOCASE PRIMARY KEY);
