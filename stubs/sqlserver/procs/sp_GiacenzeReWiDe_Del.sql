-- 012 GoPlusService (ReWiDe stock check): the rows of run @HostId.
DELETE FROM GiacenzeReWiDe WHERE HostId = RTRIM(@HostId);
