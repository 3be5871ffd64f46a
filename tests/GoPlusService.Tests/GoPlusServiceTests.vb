' 012 GoPlusService: the service class started as mono-service starts it (OnStart, its own timer,
' OnStop) against the SQL Server stand-in, and the rules its dispatch rests on.
Imports System.IO
Imports System.Reflection
Imports GoMailReport

Public Class GoPlusServiceTests
    Implements IDisposable

    ''' <summary>
    ''' This is the database name stored for company 01, which is flagged for the service.
    ''' </summary>
    Private Const Db As String = "Ditta"
    Private ReadOnly m_Sql As New SqlStandIn()
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets a fresh service,
    ''' database and log offset.
    ''' </summary>
    Private ReadOnly m_Service As New Global.GoPlusService.GoPlusService()
    ''' <summary>
    ''' This is the number of event log messages before the test, so Logged and Seen count only what
    ''' this test produced.
    ''' </summary>
    Private ReadOnly m_LogStart As Integer

    Public Sub New()
        SqlStandIn.SetParameter("DirProgrammi", NewTempDir())
        SqlStandIn.SetParameter("GoPlusServiceDebug", "1")
        ' The parameters are set before OnStart reads them; the scan interval is 1.
        SqlStandIn.SetParameter("GoPlusServiceScanTime", 1)
        m_LogStart = EventLogMessages().Count
        m_Sql.Execute("Plus", "INSERT INTO Aziende (Azienda, RagSoc, Iso, PartitaIva, CodFiscale, NomeDb, GoPlusService) VALUES ('01', 'Ditta Spa', 'IT', '01234567890', '01234567890', '" & Db & "', 1)")
        ' An empty TipiAllegati gives ImportAllegatiSync no folder to scan unless a test inserts
        ' one.
        m_Sql.Execute(Db, "DELETE FROM TipiAllegati")
    End Sub

    <Fact>
    Public Sub StartsRunsEveryJobForTheFlaggedCompanyAndStops()
        m_Sql.Execute("Plus", "INSERT INTO Aziende (Azienda, RagSoc, Iso, PartitaIva, CodFiscale, NomeDb, GoPlusService) VALUES ('02', 'Spenta', 'IT', '', '', 'Spenta', 0)")
        ' Company 03 is flagged but its database "Mancante" is never prepared, while 02 is
        ' prepared but not flagged.
        m_Sql.Execute("Plus", "INSERT INTO Aziende (Azienda, RagSoc, Iso, PartitaIva, CodFiscale, NomeDb, GoPlusService) VALUES ('03', 'Mancante', 'IT', '', '', 'Mancante', 1)")
        m_Sql.Execute("Spenta", "DELETE FROM TipiAllegati")
        Start()
        ' MailErroriProgramma is the last job in the expected order, so its Start line shows that
        ' a full pass has finished.
        Assert.True(WaitFor(Function() Logged().Any(Function(M) M = "MailErroriProgramma (Ditta) - Start")))
        Assert.Contains(Logged(), Function(M) M.StartsWith("GoPlusService avviato su connessione Data Source=127.0.0.1," & m_Sql.Port & ";User ID=sa;Password=sa;"))
        ' Distinct keeps the order of first appearance, so the assertion checks both which jobs
        ' ran and their order.
        Dim Jobs As String() = Logged().Where(Function(M) M.EndsWith(" (Ditta) - Start")).Select(Function(M) M.Split(" "c)(0)).Distinct().ToArray()
        Assert.Equal({"MailSequenzeDocumentiInConsegna", "MailSequenzeDocumentiInScadenza", "MailLettereIntento", "MailListiniOffertaInScadenza",
                      "MailOrdiniInRitardoDiConsegna", "MailCommesseFuoriBudget", "MailSollecitoFornitoriPerOrdiniInRitardoDiConsegna", "MailErroriLifo",
                      "MailLottiInPreScadenza", "MailControlloProgressivoFatturaProtocolloVendita", "MailControlloVendutoAnomalo", "MailTimeAttivita",
                      "MailPresenze", "MailEsistenzeNegativeGiornaliere", "MailSottoScorta", "MailControlloFatturazioneElettronica", "WebEdiOrdiniClienti",
                      "WebServiceDoganeSync", "ImportDaaSync", "ImportScrignoSync", "DocumentiImpiantiSync", "ProductionManagerSync", "ProduzioneTranciatiSync",
                      "ImportAllegatiSync", "FatSdiSync", "ReWiDeSync", "ReWiDeMailControlloEsistenzePlusReWiDe", "MailErroriProgramma"}, Jobs)
        ' With no settings rows every job ends quietly.
        Assert.DoesNotContain(Logged(), Function(M) M.Contains("Errore"))
        ' Neither the unflagged company nor the flagged one without a prepared database may appear
        ' in any message.
        Assert.DoesNotContain(Logged(), Function(M) M.Contains("Spenta") OrElse M.Contains("Mancante"))
        ' The timer re-arms after each scan (1 s here); OnStop ends the scans.
        Assert.True(WaitFor(Function() Seen("MailErroriProgramma (Ditta) - Start") >= 2))
        ' After Stop, a 1.5-second wait lets a scan that is still running finish logging. The
        ' count is then taken, and three more seconds, three scan intervals, must add no new Start
        ' line.
        [Stop]()
        Threading.Thread.Sleep(1500)
        Dim Scans As Integer = Seen("MailSequenzeDocumentiInConsegna (Ditta) - Start")
        Threading.Thread.Sleep(3000)
        Assert.Equal(Scans, Seen("MailSequenzeDocumentiInConsegna (Ditta) - Start"))
    End Sub

    <Fact>
    Public Sub StartWithoutConnectionDoesNotScan()
        ' An empty connection string must stop the service from scanning at all.
        SqlStandIn.SetParameter("Connessione", "")
        Start()
        ' 4.5 seconds covers several 1-second intervals in which a scan would have logged.
        Threading.Thread.Sleep(4500)
        Assert.Contains(Logged(), Function(M) M.StartsWith("Stringa connessione non presente"))
        Assert.DoesNotContain(Logged(), Function(M) M.Contains("(Ditta)"))
    End Sub

    <Fact>
    Public Sub AttachmentsWaitTheirIntervalKeptOnTheCompanyUnlessForced()
        ' F-7.pdf matches the YDoc of document 70, and B-1.pdf matches no document.
        Dim Folder As String = NewTempDir()
        File.WriteAllText(Path.Combine(Folder, "F-7.pdf"), "fattura")
        File.WriteAllText(Path.Combine(Folder, "B-1.pdf"), "bolla")
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc) VALUES (70, 'FVE', 2026, 'F', 'F-7')")
        ' The window runs from 1 to 235959 in HHMMSS form, which covers nearly the whole day. The
        ' interval is 3600 and the forced flag is off.
        m_Sql.Execute(Db, "INSERT INTO TipiAllegati (JTab, DesTab, FileImpAuto, TImpAutoIni, TImpAutoFin, TImpAutoInt, ForzaImpAuto) VALUES ('PDF', 'Copie', '" & Folder & "', 1, 235959, 3600, 0)")
        Start()
        ' First scans inside the window: the interval starts now, nothing is imported.
        Assert.True(WaitFor(Function() Seen("ImportAllegatiSync (Ditta) - OK") >= 2))
        Assert.Empty(m_Sql.Query(Db, "SELECT * FROM DocAll").Rows)
        ' Forced: imported on the next scan, the flag cleared; the file no document claims stays.
        m_Sql.Execute(Db, "UPDATE TipiAllegati SET ForzaImpAuto = 1")
        Assert.True(WaitFor(Function() m_Sql.Query(Db, "SELECT * FROM DocAll").Rows.Count > 0))
        Dim Imported As DataRow = m_Sql.Query(Db, "SELECT DocTp, DocId, TpAll, Note, Url FROM DocAll").Rows.Cast(Of DataRow).Single()
        ' Note holds the bare file name, and Url the path of the file after it was moved into the
        ' Importati subfolder.
        Assert.Equal(New Object() {"DOC", 70, "PDF", "F-7.pdf", Path.Combine(Folder, "Importati", "F-7.pdf")}, Imported.ItemArray)
        Assert.True(File.Exists(Path.Combine(Folder, "Importati", "F-7.pdf")))
        Assert.True(File.Exists(Path.Combine(Folder, "B-1.pdf")))
        ' The flag reads back as False once the import has run.
        Assert.Equal(False, m_Sql.Query(Db, "SELECT ForzaImpAuto FROM TipiAllegati").Rows(0)(0))
        ' A new file waits for the interval again.
        File.WriteAllText(Path.Combine(Folder, "F-7.pdf"), "fattura 2")
        Dim Scans As Integer = Seen("ImportAllegatiSync (Ditta) - OK")
        ' Two more OK scans give the service the chance to import the new file; the count staying
        ' at 1 shows it did not.
        Assert.True(WaitFor(Function() Seen("ImportAllegatiSync (Ditta) - OK") >= Scans + 2))
        Assert.Equal(1, m_Sql.Query(Db, "SELECT * FROM DocAll").Rows.Count)
    End Sub

    <Fact>
    Public Sub AttachmentsOutsideTheWindowAreNotImportedEvenWhenForced()
        Dim Folder As String = NewTempDir()
        File.WriteAllText(Path.Combine(Folder, "F-7.pdf"), "fattura")
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc) VALUES (70, 'FVE', 2026, 'F', 'F-7')")
        ' This picks the half of the day that does not contain the current time: 12:00:00 to
        ' 23:59:59 before noon, otherwise 00:00:01 to 11:59:59. The interval is set to 1 and the
        ' forced flag to 1.
        Dim Window As String = If(Now.Hour < 12, "120000, 235959", "1, 115959")
        m_Sql.Execute(Db, "INSERT INTO TipiAllegati (JTab, DesTab, FileImpAuto, TImpAutoIni, TImpAutoFin, TImpAutoInt, ForzaImpAuto) VALUES ('PDF', 'Copie', '" & Folder & "', " & Window & ", 1, 1)")
        Start()
        Assert.True(WaitFor(Function() Seen("ImportAllegatiSync (Ditta) - OK") >= 2))
        Assert.Empty(m_Sql.Query(Db, "SELECT * FROM DocAll").Rows)
        ' Nothing was imported, so the forced flag is still set.
        Assert.Equal(True, m_Sql.Query(Db, "SELECT ForzaImpAuto FROM TipiAllegati").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PlanGateGivesTheDueRowOnceADay()
        ' Service 29 has row 1 at TExec 2400 and rows 2 and 3 at TExec 0. Service 30 has one row
        ' at 2400, and service 31 has no rows. Every DLastExec starts at 0.
        m_Sql.Execute(Db, "INSERT INTO MailServicePlan (ServiceId, Riga, TExec, DLastExec) VALUES (29, 1, 2400, 0), (29, 2, 0, 0), (29, 3, 0, 0), (30, 1, 2400, 0)")
        ' CheckExecService is private, so it is invoked by reflection on the company built here;
        ' the Short it returns is the due row number, or 0 when no row is due.
        Dim Azienda As New GoAzienda("01", "Ditta Spa", "IT", "", "", Db, "", m_Sql.ConnectionString, 30, False)
        Dim CheckExecService = Function(ServiceId As Short) CShort(GetType(Global.GoPlusService.GoPlusService).GetMethod("CheckExecService", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, New Object() {Azienda, ServiceId}))
        ' Row 1 is not reached today (24:00); rows 2 and 3 are, one per call; then none is left.
        Assert.Equal(2S, CheckExecService(29))
        Assert.Equal(3S, CheckExecService(29))
        Assert.Equal(0S, CheckExecService(29))
        Assert.Equal(0S, CheckExecService(30))
        Assert.Equal(0S, CheckExecService(31))
        ' Year times 10000 plus month times 100 plus day gives the yyyymmdd integer compared with
        ' DLastExec.
        Dim Today As Integer = Now.Year * 10000 + Now.Month * 100 + Now.Day
        Assert.Equal({0, Today, Today}, m_Sql.Query(Db, "SELECT DLastExec FROM MailServicePlan WHERE ServiceId = 29 ORDER BY Riga").Rows.Cast(Of DataRow).Select(Function(R) CInt(R(0))).ToArray())
    End Sub

    Private Sub Start()
        ' OnStart and OnStop are protected service methods, so they are invoked by reflection;
        ' OnStart gets an empty argument array.
        GetType(Global.GoPlusService.GoPlusService).GetMethod("OnStart", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, New Object() {New String() {}})
    End Sub

    Private Sub [Stop]()
        GetType(Global.GoPlusService.GoPlusService).GetMethod("OnStop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, Nothing)
    End Sub

    Private Function Seen(Message As String) As Integer
        ' Only exact matches of the whole message are counted.
        Return Logged().Where(Function(M) M = Message).Count()
    End Function

    Private Function Logged() As List(Of String)
        Return EventLogMessages().Skip(m_LogStart).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        ' Let a scan in progress end before its database goes (it logs at every job).
        Dim Entries As Integer
        ' The loop ends only when a full second passes with no new log entry.
        Do
            Entries = EventLogMessages().Count
            Threading.Thread.Sleep(1000)
        Loop Until EventLogMessages().Count = Entries
        m_Sql.Dispose()
    End Sub
End Class
