' 010 CaldaNex: the service class started and scanned by its own timer, against the SQL Server
' stand-in, Debian's mosquitto and the machine stand-in (stubs/opcua/machine.py) on free ports.
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection

''' <summary>
''' Each test runs the service against real processes. xUnit builds a new instance for every Fact
''' and calls Dispose after it, so the constructor starts a fresh mosquitto broker and machine
''' server on new free ports. Tests set up machines through helpers that write rows into the company
''' database, call Start, then poll the event log and tables with WaitFor.
''' </summary>
Public Class CaldaNexTests
    Implements IDisposable

    ''' <summary>
    ''' Database name of company '01', written into Aziende.NomeDb; most helpers and queries use it.
    ''' </summary>
    Private Const Db As String = "Officina"
    Private ReadOnly m_Sql As New SqlStandIn()
    Private ReadOnly m_BrokerPort As Integer = FreePort()
    Private ReadOnly m_Broker As Process
    Private ReadOnly m_MachinePort As Integer = FreePort()
    Private ReadOnly m_Machine As Process
    ''' <summary>
    ''' Second machine server, started only by the tests that need one; it stays Nothing otherwise
    ''' and is passed to StopProcess on Dispose either way.
    ''' </summary>
    Private m_Lathe As Process
    ''' <summary>
    ''' The service object is created with the instance but does nothing until Start calls its
    ''' OnStart.
    ''' </summary>
    Private ReadOnly m_Service As New Global.CaldaNex.CaldaNex()
    ''' <summary>
    ''' Count of event log messages that existed before this instance's company row was inserted;
    ''' Logged skips that many, so messages from earlier tests never match.
    ''' </summary>
    Private ReadOnly m_LogStart As Integer

    Public Sub New()
        Dim Conf As String = Path.Combine(NewTempDir(), "mosquitto.conf")
        ' One listener bound to loopback on the free port, with anonymous clients allowed, since
        ' MqttMachine writes no broker credentials.
        File.WriteAllText(Conf, "listener " & m_BrokerPort & " 127.0.0.1" & vbLf & "allow_anonymous true" & vbLf)
        m_Broker = StartListening("/usr/sbin/mosquitto", "-c " & Quote(Conf), m_BrokerPort)
        ' The machine server starts with Speed 10, a ToolStartTime and an empty Recipe, and
        ' requires user op with password pw, the same credentials OpcUaMachine writes into
        ' MacchineOpeDrv04; OpcUaChangesAreStored waits for that Speed 10 as its first stored
        ' value.
        m_Machine = StartListening(Python, Quote(MachineScript) & " " & m_MachinePort & " ""ns=2;s=Press/Speed=10"" ""ns=2;s=Press/ToolStartTime=2026-12-15T06:00:00Z"" ""ns=2;s=Press/Recipe="" --user op:pw", m_MachinePort)
        ' An existing, empty program folder; StartWithoutProgramFolderDoesNotScan blanks this
        ' setting to reach the missing-folder branch.
        SqlStandIn.SetParameter("DirProgrammi", NewTempDir())
        SqlStandIn.SetParameter("CaldaNexDebug", "1")
        SqlStandIn.SetParameter("CaldaNexScanTime", 1)
        m_LogStart = EventLogMessages().Count
        ' Company 01 is flagged with GoPlusService = 1 and points at Db, where every test's
        ' machines are written.
        m_Sql.Execute("Plus", "INSERT INTO Aziende (Azienda, RagSoc, Iso, PartitaIva, CodFiscale, NomeDb, GoPlusService) VALUES ('01', 'Officina', 'IT', '01234567890', '01234567890', '" & Db & "', 1)")
    End Sub

    <Fact>
    Public Sub StartsAndScansTheFlaggedCompaniesPeriodically()
        m_Sql.Execute("Plus", "INSERT INTO Aziende (Azienda, RagSoc, Iso, PartitaIva, CodFiscale, NomeDb, GoPlusService) VALUES ('02', 'Spenta', 'IT', '', '', 'Spenta', 0)")
        ' Company 02 is not flagged and 03 is flagged but named with database Mancante; the last
        ' assertion requires that neither appears in the log and that no Error line is logged at
        ' all.
        m_Sql.Execute("Plus", "INSERT INTO Aziende (Azienda, RagSoc, Iso, PartitaIva, CodFiscale, NomeDb, GoPlusService) VALUES ('03', 'Mancante', 'IT', '', '', 'Mancante', 1)")
        m_Sql.Execute("Spenta", "DELETE FROM MacchineOpe")
        ' With MacchineOpe empty the scans find no machines, so only the start and scan log lines
        ' are checked.
        m_Sql.Execute(Db, "DELETE FROM MacchineOpe")
        Start()
        ' Two Start lines for company 01 prove that the timer fired again after the first scan.
        Assert.True(WaitFor(Function() Logged().Where(Function(M) M.Contains("(01) - Start ElaboraDriverOpcUa")).Count() >= 2))
        Assert.Contains(Logged(), Function(M) M.StartsWith("CaldaNex avviato su connessione Data Source=127.0.0.1," & m_Sql.Port & ";User ID=sa;Password=sa;"))
        Assert.DoesNotContain(Logged(), Function(M) M.Contains("(02)") OrElse M.Contains("(03)") OrElse M.Contains("Error"))
    End Sub

    <Fact>
    Public Sub StartWithoutProgramFolderDoesNotScan()
        SqlStandIn.SetParameter("DirProgrammi", "")
        Start()
        ' A fixed 4.5 second wait, because no log line marks a scan that never happens.
        Threading.Thread.Sleep(4500)
        Assert.Contains(Logged(), Function(M) M.StartsWith("Percorso programmi non presente"))
        Assert.DoesNotContain(Logged(), Function(M) M.Contains("ElaboraDriver"))
    End Sub

    <Fact>
    Public Sub MqttMessagesAreStored()
        MqttMachine("M1", "01", "127.0.0.1", "plant/P1/Counter", "plant/P1/WorkPcsStartTime")
        MqttMachine("M3", "00", "127.0.0.1", "plant/P3/State")
        Start()
        ' Publishing waits until the first MQTT pass has ended: mosquitto_pub sends non-retained
        ' messages, which the broker drops if nobody is subscribed yet.
        Assert.True(WaitFor(Function() Logged().Any(Function(M) M.Contains("(01) - End ElaboraDriverMqtt"))))
        Publish("plant/P1/Counter", "{""timestamp"":""2026-12-15T08:01:02Z"",""value"":""123""}")
        Publish("plant/P1/WorkPcsStartTime", "{""timestamp"":""2026-12-15T08:01:03Z"",""value"":""2026-12-15T07:59:00Z""}")
        Publish("plant/P3/State", "RUN")
        Assert.True(WaitFor(Function() m_Sql.Query(Db, "SELECT * FROM MacchineOpeMesData").Rows.Count = 3))
        ' The JSON timestamp fills MesDate and MesTime, and the value 123 is no date, so
        ' MesValueDate and MesValueTime stay 0. Example at UTC+1: 2026-12-15T08:01:02Z gives
        ' 20261215 and 90102.
        AssertRow("plant/P1/Counter", "M1", GoDate("2026-12-15T08:01:02Z"), GoTime("2026-12-15T08:01:02Z"), "123", 0, 0)
        ' A value that is itself a date also fills MesValueDate and MesValueTime.
        AssertRow("plant/P1/WorkPcsStartTime", "M1", GoDate("2026-12-15T08:01:03Z"), GoTime("2026-12-15T08:01:03Z"), "2026-12-15T07:59:00Z", GoDate("2026-12-15T07:59:00Z"), GoTime("2026-12-15T07:59:00Z"))
        ' M3's plain RUN payload is not JSON; it is still stored, but with zero dates and an empty
        ' or null value, since AssertRow maps DBNull to "".
        AssertRow("plant/P3/State", "M3", 0, 0, "", 0, 0)
    End Sub

    <Fact>
    Public Sub RestartFlagReloadsTheTopics()
        SqlStandIn.SetParameter("CaldaNexScanTime", 3)
        MqttMachine("M1", "01", "127.0.0.1", "plant/P1/Counter")
        Start()
        Assert.True(WaitFor(Function() Logged().Any(Function(M) M.Contains("(01) - End ElaboraDriverMqtt"))))
        ' The topic is added after the first pass, so the service is not yet subscribed to it; the
        ' "before" message is lost, and the final Single check proves it never reached the table.
        m_Sql.Execute(Db, "INSERT INTO MacchineOpeMes (JTab, NodeId) VALUES ('M1', 'plant/P1/Alarm')")
        Publish("plant/P1/Alarm", "{""timestamp"":""2026-12-15T08:00:00Z"",""value"":""before""}")
        ' Restart = 1 asks for a reconnect; the wait requires a Reconnect line followed by a
        ' finished MQTT pass, so the new topic list is in use before "after" is published.
        m_Sql.Execute(Db, "UPDATE MacchineOpeDrv03 SET Restart = 1")
        Assert.True(WaitFor(Function() Logged().SkipWhile(Function(M) Not M.Contains("(01) - Mqtt Reconnect")).Any(Function(M) M.Contains("(01) - End ElaboraDriverMqtt"))))
        m_Sql.Execute(Db, "UPDATE MacchineOpeDrv03 SET Restart = 0")
        Publish("plant/P1/Alarm", "{""timestamp"":""2026-12-15T08:00:09Z"",""value"":""after""}")
        Assert.True(WaitFor(Function() m_Sql.Query(Db, "SELECT * FROM MacchineOpeMesData WHERE NodeId = 'plant/P1/Alarm'").Rows.Count > 0))
        Assert.Equal("after", m_Sql.Query(Db, "SELECT MesValue FROM MacchineOpeMesData WHERE NodeId = 'plant/P1/Alarm'").Rows.Cast(Of DataRow).Single()(0))
    End Sub

    <Fact>
    Public Sub MachineWithoutBrokerHostIsLeftOut()
        MqttMachine("M1", "00", "127.0.0.1", "plant/P1/Counter")
        ' M4 has an empty BrokerHost; it must be left out without any Error line.
        MqttMachine("M4", "00", "", "plant/P4/Counter")
        Start()
        Assert.True(WaitFor(Function() Logged().Any(Function(M) M.Contains("(01) - End ElaboraDriverMqtt"))))
        Publish("plant/P4/Counter", "1")
        Publish("plant/P1/Counter", "1")
        Assert.True(WaitFor(Function() m_Sql.Query(Db, "SELECT * FROM MacchineOpeMesData").Rows.Count > 0))
        ' Half a second more gives a late M4 row time to arrive before Single checks that only
        ' M1's row exists.
        Threading.Thread.Sleep(500)
        Assert.Equal("M1", m_Sql.Query(Db, "SELECT JTab FROM MacchineOpeMesData").Rows.Cast(Of DataRow).Single()(0))
        Assert.DoesNotContain(Logged(), Function(M) M.Contains("Error"))
    End Sub

    <Fact>
    Public Sub OpcUaChangesAreStored()
        OpcUaMachine("M2", "ns=2;s=Press/Speed", "ns=2;s=Press/ToolStartTime")
        Start()
        ' The first stored value comes from the server's initial Speed of 10, before any change is
        ' made.
        Assert.True(WaitFor(Function() m_Sql.Query(Db, "SELECT * FROM MacchineOpeMesData WHERE NodeId = 'ns=2;s=Press/Speed' AND MesValue = '10'").Rows.Count = 1))
        Machine("set", "ns=2;s=Press/Speed", "55")
        Machine("set", "ns=2;s=Press/ToolStartTime", "2026-12-15T07:30:00Z")
        Assert.True(WaitFor(Function() m_Sql.Query(Db, "SELECT * FROM MacchineOpeMesData WHERE MesValue IN ('55', '2026-12-15T07:30:00Z')").Rows.Count = 2))
        Dim Tool As DataRow = m_Sql.Query(Db, "SELECT * FROM MacchineOpeMesData WHERE MesValue = '2026-12-15T07:30:00Z'").Rows(0)
        Assert.Equal({"M2", "ns=2;s=Press/ToolStartTime"}, {Tool("JTab"), Tool("NodeId")})
        ' The date in ToolStartTime's value fills MesValueDate and MesValueTime, while MesDate is
        ' today's date: UtcNow in round-trip format ends in Z, so GoDate turns it into local time.
        Assert.Equal({GoDate("2026-12-15T07:30:00Z"), GoTime("2026-12-15T07:30:00Z")}, {Tool("MesValueDate"), Tool("MesValueTime")})
        Assert.Equal(GoDate(DateTime.UtcNow.ToString("o")), Tool("MesDate"))
    End Sub

    <Fact>
    Public Sub PendingValuesAreWrittenToTheMachineAndConfirmed()
        OpcUaMachine("M2", "ns=2;s=Press/Speed")
        ' A second machine, on its own server: each machine is written only its own values.
        Dim LathePort As Integer = FreePort()
        ' M6's own server holds Lathe/Recipe = A, so a write sent to the wrong machine would leave
        ' A there.
        m_Lathe = StartListening(Python, Quote(MachineScript) & " " & LathePort & " ""ns=2;s=Lathe/Recipe=A""", LathePort)
        OpcUaMachine("M6")
        m_Sql.Execute(Db, "UPDATE MacchineOpeDrv04 SET EndpointUrl = 'opc.tcp://127.0.0.1:" & LathePort & "' WHERE JTab = 'M6'")
        ' A third machine is offline: its value stays pending for a later scan.
        OpcUaMachine("M7")
        ' FreePort returns a port where nothing is started, so nothing answers at M7's endpoint.
        m_Sql.Execute(Db, "UPDATE MacchineOpeDrv04 SET EndpointUrl = 'opc.tcp://127.0.0.1:" & FreePort() & "' WHERE JTab = 'M7'")
        ' Work rows 7, 8 and 9, one per machine, all open with DFine 0; the MacchineOpeDrv04Write
        ' rows share their RigaId.
        m_Sql.Execute(Db, "INSERT INTO DocTesLav (RigaId, DocId, JMacOpe, DInvio, DFine, TFine, DesStato) VALUES (7, 100, 'M2', 20261201, 0, 0, 'DA INVIARE'), (8, 101, 'M6', 20261201, 0, 0, 'DA INVIARE'), (9, 102, 'M7', 20261201, 0, 0, 'DA INVIARE')")
        m_Sql.Execute(Db, "INSERT INTO MacchineOpeDrv04Write (RigaId, JMacOpe, NodeId, VarValue) VALUES (7, 'M2', 'ns=2;s=Press/Recipe', 'R-42'), (8, 'M6', 'ns=2;s=Lathe/Recipe', 'B'), (9, 'M7', 'ns=2;s=Press/Recipe', 'C')")
        Start()
        ' Waiting for M7's write error followed by the end of an OPC UA pass ensures that the pass
        ' which tried all three writes has finished.
        Assert.True(WaitFor(Function() Logged().SkipWhile(Function(M) Not M.Contains("Tornio M7 - OpcUa-Write Error")).Any(Function(M) M.Contains("(01) - End ElaboraDriverOpcUa"))))
        ' Only row 9, for M7, is still open; rows 7 and 8 were closed once written.
        Assert.True(WaitFor(Function() m_Sql.Query(Db, "SELECT * FROM DocTesLav WHERE DFine = 0").Rows.Count = 1))
        Assert.Equal(9, CInt(m_Sql.Query(Db, "SELECT RigaId FROM DocTesLav WHERE DFine = 0").Rows(0)(0)))
        Assert.Equal("R-42", Machine("get", "ns=2;s=Press/Recipe"))
        ' The Machine helper always targets m_MachinePort, so the lathe is read by running the
        ' script directly on LathePort.
        Assert.Equal("B", Run(Python, Quote(MachineScript) & " get " & LathePort & " ""ns=2;s=Lathe/Recipe"""))
        Dim Sent As DataRow = m_Sql.Query(Db, "SELECT * FROM MacchineOpeMesData WHERE NodeId = 'ns=2;s=Press/Recipe'").Rows(0)
        Dim Work As DataRow = m_Sql.Query(Db, "SELECT * FROM DocTesLav WHERE RigaId = 7").Rows(0)
        Assert.Equal({"M2", "R-42"}, {Sent("JTab"), Sent("MesValue")})
        ' A confirmed row takes the stored row's MesDate and MesTime as DFine and TFine, keeps
        ' DInvio and gets the new DesStato.
        Assert.Equal({Sent("MesDate"), Sent("MesTime"), 20261201, "DATI RICEVUTI DALLA MACCHINA"}, {Work("DFine"), Work("TFine"), Work("DInvio"), Work("DesStato")})
    End Sub

    <Fact>
    Public Sub TwoCompaniesWithTheSameMachineCodesAreKeptApart()
        ' The second company has the same machines, each with its own topic, server and value.
        MqttMachine("M1", "00", "127.0.0.1", "plant/P1/State")
        OpcUaMachine("M2")
        m_Sql.Execute(Db, "INSERT INTO DocTesLav (RigaId, DocId, JMacOpe, DInvio, DFine, TFine, DesStato) VALUES (7, 100, 'M2', 20261201, 0, 0, 'DA INVIARE')")
        m_Sql.Execute(Db, "INSERT INTO MacchineOpeDrv04Write (RigaId, JMacOpe, NodeId, VarValue) VALUES (7, 'M2', 'ns=2;s=Press/Recipe', 'R-42')")
        ' Officina2 is a second flagged company; the loop copies each machine table from Db with a
        ' three-part-name INSERT ... SELECT, so both databases start with the same machine codes.
        m_Sql.Execute("Plus", "INSERT INTO Aziende (Azienda, RagSoc, Iso, PartitaIva, CodFiscale, NomeDb, GoPlusService) VALUES ('02', 'Officina Due', 'IT', '', '', 'Officina2', 1)")
        For Each Table As String In {"TabDes", "MacchineOpe", "MacchineOpeDrv03", "MacchineOpeDrv04", "MacchineOpeMes", "DocTesLav", "MacchineOpeDrv04Write"}
            m_Sql.Execute(Db, "INSERT INTO Officina2.dbo." & Table & " SELECT * FROM " & Table)
        Next
        Dim LathePort As Integer = FreePort()
        m_Lathe = StartListening(Python, Quote(MachineScript) & " " & LathePort & " ""ns=2;s=Press/Recipe=A""", LathePort)
        m_Sql.Execute("Officina2", "UPDATE MacchineOpeMes SET NodeId = 'plant/Q1/State' WHERE JTab = 'M1'")
        ' The ClientId must differ between companies: an MQTT broker disconnects a client when
        ' another connects with the same ClientId.
        m_Sql.Execute("Officina2", "UPDATE MacchineOpeDrv03 SET ClientId = 'caldanex-02-M1'")
        m_Sql.Execute("Officina2", "UPDATE MacchineOpeDrv04 SET EndpointUrl = 'opc.tcp://127.0.0.1:" & LathePort & "'")
        ' Company 02's M2 points at a second server holding Press/Recipe = A and must write B
        ' there, while company 01 writes R-42 to the shared server on the same node id.
        m_Sql.Execute("Officina2", "UPDATE MacchineOpeDrv04Write SET VarValue = 'B'")
        Start()
        Assert.True(WaitFor(Function() Logged().Any(Function(M) M.Contains("(02) - End ElaboraDriverMqtt"))))
        Publish("plant/P1/State", "RUN")
        Publish("plant/Q1/State", "STOP")
        Assert.True(WaitFor(Function() m_Sql.Query("Officina2", "SELECT * FROM MacchineOpeMesData WHERE NodeId = 'plant/Q1/State'").Rows.Count = 1))
        ' The work rows of both databases must end closed.
        Assert.True(WaitFor(Function() m_Sql.Query(Db, "SELECT * FROM DocTesLav WHERE DFine = 0").Rows.Count + m_Sql.Query("Officina2", "SELECT * FROM DocTesLav WHERE DFine = 0").Rows.Count = 0))
        ' Company 01 stored only its own topic and never Q1's message.
        Assert.Equal("plant/P1/State", m_Sql.Query(Db, "SELECT NodeId FROM MacchineOpeMesData WHERE JTab = 'M1'").Rows.Cast(Of DataRow).Single()(0))
        Assert.Equal("R-42", Machine("get", "ns=2;s=Press/Recipe"))
        Assert.Equal("B", Run(Python, Quote(MachineScript) & " get " & LathePort & " ""ns=2;s=Press/Recipe"""))
    End Sub

    <Fact>
    Public Sub SubscriptionsThatFailedToLoadAreLoadedAgainBeforeConnecting()
        MqttMachine("M1", "00", "127.0.0.1", "plant/P1/State")
        OpcUaMachine("M2", "ns=2;s=Press/Speed")
        ' The nodes' table is missing at the first scan, as in a passing database failure.
        m_Sql.Execute(Db, "ALTER TABLE MacchineOpeMes RENAME TO MacchineOpeMesAltrove")
        Start()
        Assert.True(WaitFor(Function() Logged().Any(Function(M) M.Contains("(01) - End ElaboraDriverOpcUa"))))
        Assert.Contains(Logged(), Function(M) M.Contains("LoadMqttSubscriptions"))
        Assert.Contains(Logged(), Function(M) M.Contains("LoadOpcUaSubscriptions"))
        ' Once the table is restored, later scans must load the subscriptions again and connect
        ' with them, without a new Start.
        m_Sql.Execute(Db, "ALTER TABLE MacchineOpeMesAltrove RENAME TO MacchineOpeMes")
        Assert.True(WaitFor(Function() m_Sql.Query(Db, "SELECT * FROM MacchineOpeMesData WHERE NodeId = 'ns=2;s=Press/Speed' AND MesValue = '10'").Rows.Count = 1))
        ' Publishing waits for a Connect line followed by a finished MQTT pass.
        Assert.True(WaitFor(Function() Logged().SkipWhile(Function(M) Not M.Contains("(01) - Mqtt Connect")).Any(Function(M) M.Contains("(01) - End ElaboraDriverMqtt"))))
        Publish("plant/P1/State", "RUN")
        Assert.True(WaitFor(Function() m_Sql.Query(Db, "SELECT * FROM MacchineOpeMesData WHERE NodeId = 'plant/P1/State'").Rows.Count = 1))
    End Sub

    <Fact>
    Public Sub DateTimeAndNodeNameRules()
        Dim Rules As Type = GetType(Global.CaldaNex.CaldaNex).Assembly.GetType("CaldaNex.CaldaNexModule")
        ' The rules are public shared functions of CaldaNexModule, so they are invoked by
        ' reflection with a Nothing target.
        Dim Rule = Function(Name As String, Value As String) Rules.GetMethod(Name).Invoke(Nothing, New Object() {Value})
        ' A date and time without zone are taken as UTC and given in local time.
        Dim Local As DateTime = New DateTime(2026, 12, 15, 23, 10, 5, DateTimeKind.Utc).ToLocalTime()
        ' Example at UTC+1: 2026-12-15 23:10:05 UTC is 00:10:05 on the 16th, so the expected
        ' results are 20261216 and 1005.
        Assert.Equal(Local.Year * 10000 + Local.Month * 100 + Local.Day, Rule("TextDateToGoData", "2026-12-15 23:10:05"))
        Assert.Equal(Local.Hour * 10000 + Local.Minute * 100 + Local.Second, Rule("TextDateToGoTimeLong", "2026-12-15 23:10:05"))
        Assert.Equal(0, Rule("TextDateToGoData", "non una data"))
        Assert.Equal(0, Rule("TextDateToGoTimeLong", ""))
        ' A trailing space is dropped and only the part after the '/' is kept; a name without '/'
        ' comes back whole, and Nothing gives "".
        Assert.Equal("ToolStartTime", Rule("GetNodeName", "ns=2;s=Press/ToolStartTime "))
        Assert.Equal("Speed", Rule("GetNodeName", "Speed"))
        Assert.Equal("", Rule("GetNodeName", Nothing))
    End Sub

    Private Sub Start()
        ' OnStart is non-public and is called with an empty argument array; from then on the
        ' service's own timer drives every scan.
        GetType(Global.CaldaNex.CaldaNex).GetMethod("OnStart", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, New Object() {New String() {}})
    End Sub

    ''' <summary>
    ''' Writes the TabDes, MacchineOpe (driver '03') and MacchineOpeDrv03 rows for one machine, with
    ''' the test broker's port and a ClientId built from JTab, plus one MacchineOpeMes row per
    ''' topic; Host may be "" to leave BrokerHost empty.
    ''' </summary>
    Private Sub MqttMachine(JTab As String, MachineType As String, Host As String, ParamArray Topics() As String)
        m_Sql.Execute(Db, String.Format("INSERT INTO TabDes (TpTab, JTab, DesTab) VALUES ('MAO', '{0}', 'Pressa {0}')", JTab))
        m_Sql.Execute(Db, String.Format("INSERT INTO MacchineOpe (JTab, TpDriver) VALUES ('{0}', '03')", JTab))
        m_Sql.Execute(Db, String.Format("INSERT INTO MacchineOpeDrv03 (JTab, BrokerHost, BrokerPort, MachineId, MachineType, ClientId, Restart) VALUES ('{0}', '{1}', {2}, 'P-{0}', '{3}', 'caldanex-{0}', 0)", JTab, Host, m_BrokerPort, MachineType))
        For Each Topic As String In Topics
            m_Sql.Execute(Db, String.Format("INSERT INTO MacchineOpeMes (JTab, NodeId) VALUES ('{0}', '{1}')", JTab, Topic))
        Next
    End Sub

    ''' <summary>
    ''' Writes a driver '04' machine pointing at the shared server, with security modes 'N' and the
    ''' op/pw login; with no nodes the machine still exists, and tests then repoint its EndpointUrl.
    ''' </summary>
    Private Sub OpcUaMachine(JTab As String, ParamArray Nodes() As String)
        m_Sql.Execute(Db, String.Format("INSERT INTO TabDes (TpTab, JTab, DesTab) VALUES ('MAO', '{0}', 'Tornio {0}')", JTab))
        m_Sql.Execute(Db, String.Format("INSERT INTO MacchineOpe (JTab, TpDriver) VALUES ('{0}', '04')", JTab))
        m_Sql.Execute(Db, String.Format("INSERT INTO MacchineOpeDrv04 (JTab, EndpointUrl, SecurityMode, SecurityPolicy, CertificateSize, MachineId, MachineType, IdUserName, IdPassword, Restart) VALUES ('{0}', 'opc.tcp://127.0.0.1:{1}', 'N', 'N', '2', 'T-{0}', '01', 'op', 'pw', 0)", JTab, m_MachinePort))
        For Each Node As String In Nodes
            m_Sql.Execute(Db, String.Format("INSERT INTO MacchineOpeMes (JTab, NodeId) VALUES ('{0}', '{1}')", JTab, Node))
        Next
    End Sub

    Private Sub AssertRow(Topic As String, ParamArray Expected() As Object)
        ' The columns are read in a fixed order matching Expected, from the first row for the
        ' topic only; DBNull becomes "", so a null column equals "".
        Dim Row As DataRow = m_Sql.Query(Db, "SELECT JTab, MesDate, MesTime, MesValue, MesValueDate, MesValueTime FROM MacchineOpeMesData WHERE NodeId = '" & Topic & "'").Rows(0)
        Assert.Equal(Expected, Row.ItemArray.Select(Function(V) If(TypeOf V Is DBNull, "", V)).ToArray())
    End Sub

    Private Shared Function GoDate(Text As String) As Integer
        ' DateTime.Parse turns a text ending in Z into local time, so this is the local date; a
        ' text without a zone is not converted.
        Dim Value As DateTime = DateTime.Parse(Text)
        Return Value.Year * 10000 + Value.Month * 100 + Value.Day
    End Function

    Private Shared Function GoTime(Text As String) As Integer
        ' ToLocalTime leaves Parse's Local result unchanged and treats a text without a zone as
        ' UTC.
        Dim Value As DateTime = DateTime.Parse(Text).ToLocalTime()
        Return Value.Hour * 10000 + Value.Minute * 100 + Value.Second
    End Function

    Private Function Logged() As List(Of String)
        Return EventLogMessages().Skip(m_LogStart).ToList()
    End Function

    Private Sub Publish(Topic As String, Payload As String)
        Run("/usr/bin/mosquitto_pub", "-h 127.0.0.1 -p " & m_BrokerPort & " -t " & Quote(Topic) & " -m " & Quote(Payload))
    End Sub

    Private Function Machine(Command As String, Node As String, Optional Value As String = "") As String
        ' Runs the script in command mode as command, port, node and value; a get passes "" as the
        ' value.
        Return Run(Python, Quote(MachineScript) & " " & Command & " " & m_MachinePort & " " & Quote(Node) & " " & Quote(Value))
    End Function

    Private Shared ReadOnly Property MachineScript As String
        Get
            Return Path.Combine(RepoRoot(), "stubs", "opcua", "machine.py")
        End Get
    End Property

    Private Shared Function Quote(Text As String) As String
        ' Backslash-escaped inner quotes keep a payload one argument when Arguments is split, e.g.
        ' {"value":"1"} becomes "{\"value\":\"1\"}".
        Return """" & Text.Replace("""", "\""") & """"
    End Function

    Private Shared Function Run(FileName As String, Arguments As String) As String
        Using Started As Process = Process.Start(New ProcessStartInfo(FileName, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' All output is read before WaitForExit, so a full output pipe cannot block the child
            ' while the test waits for it to exit.
            Dim Output As String = Started.StandardOutput.ReadToEnd()
            Started.WaitForExit()
            Return Output.Trim()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A scan still running re-arms the timer when it ends: make that re-arm never fire.
        GetType(Global.CaldaNex.CaldaNex).GetField("m_ScanTime", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(m_Service, Threading.Timeout.Infinite)
        ' OnStop runs only once the timer can no longer re-arm.
        GetType(Global.CaldaNex.CaldaNex).GetMethod("OnStop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, Nothing)
        Threading.Thread.Sleep(500)
        StopProcess(m_Machine)
        StopProcess(m_Lathe)
        StopProcess(m_Broker)
        m_Sql.Dispose()
    End Sub
End Class
