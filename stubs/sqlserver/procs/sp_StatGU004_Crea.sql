-- 012 GoPlusService: the sales statistics per customer, month by month for host @HostId: takes the
-- invoiced lines (documents of a customer with an invoice number) of this year up to the report day
-- (today, or the end of last month when @ReportFM) and of the year before; @DDocAttFin is the report
-- day, @DDocPerFin the same day a year before, @DDocPreFin the last day of the year before.
DELETE FROM StatGU WHERE HostId = @HostId AND Stat = 4;
INSERT INTO StatGU (HostId, Stat, Periodo, DDoc, Mese, DPerFin, JConto, JAgente, Reparto, JClasse, JGruppo, Qt, Val)
SELECT @HostId, 4, CASE WHEN DocTes.DDoc / 10000 = F.Fin / 10000 THEN 'A' ELSE 'P' END, DocTes.DDoc, DocTes.DDoc / 100 % 100, F.Fin - 10000,
       DocTes.JConto, DocTes.JAgente, Articoli.Reparto, Articoli.JClasse, Articoli.JGruppo, DocRig.Qt, DocRig.Qt * DocRig.PzNetto
FROM DocRig
INNER JOIN DocTes ON DocTes.DocId = DocRig.DocId
INNER JOIN Articoli ON Articoli.CaId = DocRig.CaId
CROSS JOIN (SELECT CASE WHEN @ReportFM = 1 THEN DateToGoData(date('now', 'localtime', 'start of month', '-1 day')) ELSE DateToGoData(date('now', 'localtime')) END AS Fin) AS F
WHERE DocTes.TpConto = 'C' AND DocTes.YFat <> 0 AND DocTes.DDoc <= F.Fin AND DocTes.DDoc / 10000 >= F.Fin / 10000 - 1;
SELECT Fin AS "@DDocAttFin", Fin - 10000 AS "@DDocPerFin", (Fin / 10000 - 1) * 10000 + 1231 AS "@DDocPreFin" FROM (SELECT CASE WHEN @ReportFM = 1 THEN DateToGoData(date('now', 'localtime', 'start of month', '-1 day')) ELSE DateToGoData(date('now', 'localtime')) END AS Fin);
