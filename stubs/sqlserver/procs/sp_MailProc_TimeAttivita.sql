-- 012 GoPlusService: today's activities declared on the jobs, by manager and employee.
SELECT IFNULL(Resp.DesTab, '') AS DesResponsabile, Dipendenti.DesTab AS DesDipendente, IFNULL(CliFor.RagSoc, '') AS DesFornitore,
       IFNULL(Commesse.AnnoCommessa || '/' || Commesse.JSeqCommessa || '/' || Commesse.YCommessa, '') AS NumCommessa,
       IFNULL(Commesse.DesCommessa, '') AS DesCommessa, TimeAttivita.TAttivita
FROM TimeAttivita
INNER JOIN Dipendenti ON Dipendenti.JTab = TimeAttivita.JDipendente
LEFT JOIN Dipendenti AS Resp ON Resp.JTab = Dipendenti.JResponsabile
LEFT JOIN CliFor ON CliFor.TpConto = 'F' AND CliFor.JConto = TimeAttivita.JFornitore AND TimeAttivita.JFornitore <> 0
LEFT JOIN Commesse ON Commesse.CommessaId = TimeAttivita.CommessaId
WHERE TimeAttivita.DReg = DateToGoData(date('now', 'localtime'))
ORDER BY DesResponsabile, DesDipendente;
