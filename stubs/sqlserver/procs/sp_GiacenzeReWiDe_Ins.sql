-- 012 GoPlusService (ReWiDe stock check): the registry's stock @QtEsi of item @Ca in the depot with
-- ICQRF code @CodICQRF, for run @HostId.
INSERT INTO GiacenzeReWiDe (HostId, CodICQRF, Ca, Um)
SELECT RTRIM(@HostId), @CodICQRF, @Ca, IFNULL(@Um, '')
WHERE NOT EXISTS (SELECT 1 FROM GiacenzeReWiDe WHERE HostId = RTRIM(@HostId) AND CodICQRF = @CodICQRF AND Ca = @Ca);
UPDATE GiacenzeReWiDe SET QtEsiReWiDe = QtEsiReWiDe + @QtEsi WHERE HostId = RTRIM(@HostId) AND CodICQRF = @CodICQRF AND Ca = @Ca;
