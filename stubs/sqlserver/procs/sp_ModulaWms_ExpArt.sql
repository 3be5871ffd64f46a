-- 012 GoPlusService (Modula WMS): exports the items to the WMS exchange table.
INSERT OR REPLACE INTO ModulaExpArticoli (Ca, DesArt, Um) SELECT Ca, DesArt, Um FROM Articoli;
