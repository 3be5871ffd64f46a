-- 013 PlusCE: the description of code @JTab in coded table @TpTab ('' when none).
SELECT COALESCE((SELECT DesTab FROM TabDes WHERE TpTab = @TpTab AND JTab = @JTab), '') AS "@DesTab";
