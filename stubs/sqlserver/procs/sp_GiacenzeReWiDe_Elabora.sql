-- 012 GoPlusService (ReWiDe stock check): depot and item descriptions for the rows only the
-- registry had, for run @HostId.
UPDATE GiacenzeReWiDe SET JDep = IFNULL((SELECT JTab FROM Depositi WHERE CodICQRF = GiacenzeReWiDe.CodICQRF LIMIT 1), ''),
       DesDep = IFNULL((SELECT DesTab FROM Depositi WHERE CodICQRF = GiacenzeReWiDe.CodICQRF LIMIT 1), GiacenzeReWiDe.CodICQRF),
       DesArt = IFNULL((SELECT DesArt FROM Articoli WHERE Ca = GiacenzeReWiDe.Ca), '')
WHERE HostId = RTRIM(@HostId) AND JDep = '';
