-- 013 PlusCE: the menu of terminal @JTab as "TpApp@AppId@DesMenu;..." in Ordine order.
SELECT COALESCE((SELECT group_concat(TpApp || '@' || AppId || '@' || DesMenu, ';')
                  FROM (SELECT * FROM WinCeTerminaliApp WHERE JTab = @JTab ORDER BY Ordine, AppId)),
                 'ESC@0@Esci') AS "@Menu";
