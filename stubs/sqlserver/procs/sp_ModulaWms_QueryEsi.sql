-- 012 GoPlusService (Modula WMS): items whose stock in depot 'WMS' differs from the WMS's own
-- (@Differenze 1: only those; @Ca/@DesArt/@Marca filter by start when given).
-- PARAMS: @Ca, @DesArt, @Marca, @Differenze
SELECT Articoli.Ca, Articoli.DesArt, Articoli.Marca, Articoli.Um,
       IFNULL((SELECT SUM(QtEsi) FROM Esistenze WHERE JDep = 'WMS' AND CaId = Articoli.CaId), 0) AS "QtEsi [DECIMAL]",
       IFNULL(ModulaGiacenze.QtWms, 0) AS "QtWms [DECIMAL]"
FROM Articoli LEFT JOIN ModulaGiacenze ON ModulaGiacenze.Ca = Articoli.Ca
WHERE Articoli.Ca LIKE IFNULL(@Ca, '') || '%' AND IFNULL(Articoli.DesArt, '') LIKE IFNULL(@DesArt, '') || '%' AND Articoli.Marca LIKE IFNULL(@Marca, '') || '%'
AND (IFNULL(@Differenze, 0) = 0 OR IFNULL((SELECT SUM(QtEsi) FROM Esistenze WHERE JDep = 'WMS' AND CaId = Articoli.CaId), 0) <> IFNULL(ModulaGiacenze.QtWms, 0))
ORDER BY Articoli.Ca;
