-- 013 PlusCE: the open orders terminal @HostId may pick from, with their selection flag.
SELECT s.DocId, d.YDoc, d.DDoc, s.Sel FROM WinCeDocSel s JOIN DocTes d ON d.DocId = s.DocId
WHERE s.HostId = @HostId ORDER BY CASE @KeyName WHEN 'JConto' THEN d.JConto ELSE 0 END, d.DDoc DESC, d.YDoc DESC;
