-- 013 PlusCE: records the version terminal @JTab is running.
UPDATE WinCeTerminali SET Versione = @Versione WHERE JTab = @JTab;
