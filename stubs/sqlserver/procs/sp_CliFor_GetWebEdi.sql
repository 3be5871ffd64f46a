-- 012 GoPlusService (EDI orders): @JConto = the account of type @TpConto whose EDI sender ids are
-- @BgmMitt1/@BgmMitt2, @JRecapito = its delivery address with EDI code @CodCons/@QCodCons; 0 when
-- none matches.
SELECT IFNULL((SELECT JConto FROM CliFor WHERE TpConto = @TpConto AND IdEdi1 = @BgmMitt1 AND IFNULL(IdEdi2, '') = @BgmMitt2), 0) AS "@JConto",
       IFNULL((SELECT Recapiti.JRecapito FROM Recapiti INNER JOIN CliFor ON CliFor.TpConto = Recapiti.TpConto AND CliFor.JConto = Recapiti.JConto
               WHERE CliFor.TpConto = @TpConto AND CliFor.IdEdi1 = @BgmMitt1 AND IFNULL(CliFor.IdEdi2, '') = @BgmMitt2
               AND Recapiti.CodEdi = @CodCons AND Recapiti.QCodEdi = @QCodCons), 0) AS "@JRecapito";
