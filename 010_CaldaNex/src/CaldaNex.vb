' Windows service that reads its settings from the registry at start and then runs periodic passes
' on a one-shot timer, which is re-armed after each pass so only one pass runs at a time. Each
' pass loads the enabled companies once from the Plus database. For each company it then syncs the
' MQTT (driver '03') and OPC UA (driver '04') machines listed in that company's database. Machines
' are created once and cached in two dictionaries keyed "company|JTab", and their subscription
' lists come from a stored procedure. A machine whose list failed to load sits in a reload set and
' is skipped until a later load succeeds. For OPC UA machines, pending values read from the
' database are written to nodes, and each successful write is confirmed by two further stored
' procedures.
Imports System.ServiceProcess
Imports System.Threading
Imports System.Data.SqlClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class CaldaNex
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Filled on the first pass whose company query returns rows. While it stays empty the query is
    ''' repeated on every pass, and once it holds rows it is never reloaded for the life of this
    ''' instance.
    ''' </summary>
    Private m_Aziende As List(Of GoAzienda) = New List(Of GoAzienda)
    ''' <summary>
    ''' Programs directory read from the registry and handed to each GoAzienda. If it is empty,
    ''' OnStart returns before arming the timer.
    ''' </summary>
    Private m_DirProgrammi As String
    ''' <summary>
    ''' Registry connection string with blank parts and any part containing PROVIDER removed. Each
    ''' kept part ends in ";" so "Database=..." can be appended directly. Example: "Provider=X;
    ''' Server=s ;;Trusted_Connection=yes" becomes "Server=s;Trusted_Connection=yes;".
    ''' </summary>
    Private m_ConnectionString As String
    Private m_Debug As Boolean
    ''' <summary>
    ''' Delay in milliseconds from the end of one pass to the next: the registry value in seconds
    ''' times 1000, so the default 180 gives 180000.
    ''' </summary>
    Private m_ScanTime As Integer
    ''' <summary>
    ''' Seconds written to the registry when no scan time is stored yet.
    ''' </summary>
    Private m_ScanTimeDefault As Integer
    ''' <summary>
    ''' Seconds from OnStart to the first pass.
    ''' </summary>
    Private m_ScanTimeStart As Integer
    ''' <summary>
    ''' Seconds handed to each GoAzienda; the confirmation commands read their timeout back from the
    ''' company object.
    ''' </summary>
    Private m_CommandTimeout As Int16
    ''' <summary>
    ''' Created with period Infinite, so it fires once per Change call; ServiceTimerFired re-arms it
    ''' at the end of each pass.
    ''' </summary>
    Private m_Timer As System.Threading.Timer
    ''' <summary>
    ''' Keyed by company and JTab and kept across scans, so a connection opened once is
    ''' reused on every later scan.
    ''' </summary>
    Private m_MesMqtt As Dictionary(Of String, GoPlusMesMqtt) = New Dictionary(Of String, GoPlusMesMqtt)
    ''' <summary>
    ''' OPC UA counterpart of m_MesMqtt, using the same "company|JTab" keys.
    ''' </summary>
    Private m_MesOpcUa As Dictionary(Of String, GoPlusMesOpcUa) = New Dictionary(Of String, GoPlusMesOpcUa)
    ' Machines whose last subscription load failed; they are not connected until a load succeeds.
    Private m_MqttReload As HashSet(Of GoPlusMesMqtt) = New HashSet(Of GoPlusMesMqtt)
    ''' <summary>
    ''' OPC UA counterpart of m_MqttReload; ElaboraDriverOpcUa also skips sending values to machines
    ''' in this set that are not connected.
    ''' </summary>
    Private m_OpcUaReload As HashSet(Of GoPlusMesOpcUa) = New HashSet(Of GoPlusMesOpcUa)

    ''' <summary>
    ''' Creates any missing registry values with defaults so the reads that follow find them, then
    ''' arms the timer for a first pass after m_ScanTimeStart seconds. An empty programs directory
    ''' or connection string is logged and OnStart returns normally without a timer, so no pass ever
    ''' runs. Any exception is logged the same way.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        m_DirProgrammi = ""
        ' Reset before the loop below appends to it with +=, so a repeated OnStart on the same
        ' instance does not double the string.
        m_ConnectionString = ""
        m_Debug = False
        m_ScanTimeDefault = 180
        m_ScanTimeStart = 3
        Try
            ' A missing value reads as Nothing and is created; an existing value, even an empty
            ' one, is left as stored.
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "DirProgrammi", Nothing) Is Nothing Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "DirProgrammi", "")
            End If
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "Connessione", Nothing) Is Nothing Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "Connessione", "")
            End If
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "CaldaNexDebug", Nothing) Is Nothing Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "CaldaNexDebug", "0")
            End If
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "CaldaNexScanTime", Nothing) Is Nothing Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "CaldaNexScanTime", m_ScanTimeDefault)
            End If
            m_DirProgrammi = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "DirProgrammi", ""), String)
            ' The value is split on ";" so each key=value part can be filtered on its own.
            Dim values() As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "Connessione", Nothing).ToString().Split(";"c)
            For n = 0 To UBound(values)
                ' ToUpper makes the PROVIDER test case-insensitive, and it matches the word
                ' anywhere in a part, not only as the key.
                If values(n).Trim <> "" And Not values(n).ToUpper.Contains("PROVIDER") Then
                    m_ConnectionString += values(n).Trim & ";"
                End If
            Next
            ' A stored "1" turns on the debug entries written across this class; any other value
            ' leaves them off.
            m_Debug = (My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "CaldaNexDebug", "0") = "1")
            ' A stored 0 gives a delay of 0, which re-arms the timer to fire again at once after
            ' each pass.
            m_ScanTime = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "CaldaNexScanTime", 0) * 1000
            ' 900 seconds, passed on to every company.
            m_CommandTimeout = 900
            ' Both checks run only after all values have been read, and each one stops before the
            ' timer is created.
            If String.IsNullOrEmpty(m_DirProgrammi) Then
                EventLog.WriteEntry("Percorso programmi non presente: " & m_DirProgrammi)
                Return
            End If
            If String.IsNullOrEmpty(m_ConnectionString) Then
                EventLog.WriteEntry("Stringa connessione non presente: " & m_ConnectionString)
                Return
            End If
            'Configure timer
            m_Timer = New Timer(AddressOf Me.ServiceTimerFired, Nothing, m_ScanTimeStart * 1000, Timeout.Infinite)
            ' Logs the filtered connection string, without any PROVIDER part.
            If m_Debug Then
                EventLog.WriteEntry("CaldaNex avviato su connessione " & m_ConnectionString)
            End If
        Catch ex As Exception
            ' Logs the message only; the service still reports as started.
            EventLog.WriteEntry("CaldaNex - Errore avvio servizio: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Setting both due time and period to Infinite stops further firings; no machine connection is
    ''' closed here.
    ''' </summary>
    Protected Overrides Sub OnStop()
        If m_Timer IsNot Nothing Then
            m_Timer.Change(Timeout.Infinite, Timeout.Infinite)
        End If
    End Sub

    ''' <summary>
    ''' One pass. It loads the companies if the list is empty, then runs MQTT and then OPC UA for
    ''' each company. Each Elabora method catches its own exceptions, so a failing company does not
    ''' stop the others. Only a failure while loading the companies ends the pass early. The timer
    ''' is re-armed after the Try block, so a failed pass is followed by another after m_ScanTime.
    ''' </summary>
    Private Sub ServiceTimerFired(ByVal state As Object)
        'Questo evento scatta alla scadenza del Timer:
        'disattivo il timer per evitare sovrapposizione di elaborazioni
        m_Timer.Change(Timeout.Infinite, Timeout.Infinite)
        ' Exceptions from the company query land in the catch below; the timer is still re-armed
        ' afterwards.
        Try
            'Carica elenco aziende
            If m_Aziende.Count = 0 Then
                ' The company list lives in the Plus database, named explicitly here; each
                ' company's machines come from its own NomeDb database.
                Using db As SqlClient.SqlConnection = New SqlClient.SqlConnection(m_ConnectionString & "Database=Plus" & ";")
                    db.Open()
                    Dim strSql As String = ""
                    strSql += "SELECT Aziende.Azienda,"
                    strSql += vbCrLf & "       Aziende.RagSoc,"
                    strSql += vbCrLf & "       Aziende.Iso,"
                    strSql += vbCrLf & "       Aziende.PartitaIva,"
                    strSql += vbCrLf & "       Aziende.CodFiscale,"
                    strSql += vbCrLf & "       Aziende.NomeDb"
                    strSql += vbCrLf & "FROM   Aziende"
                    ' Keeps companies flagged GoPlusService = 1 whose NomeDb exists on the server;
                    ' the case-insensitive collation lets names that differ only in case still
                    ' match.
                    strSql += vbCrLf & "WHERE  Aziende.GoPlusService = 1"
                    strSql += vbCrLf & "AND    EXISTS (SELECT Master.dbo.sysdatabases.Name"
                    strSql += vbCrLf & "               FROM   Master.dbo.sysdatabases"
                    strSql += vbCrLf & "               WHERE  Master.dbo.sysdatabases.Name = Aziende.NomeDb COLLATE SQL_LATIN1_General_CP1_CI_AS)"
                    Using comm As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSql, db)
                        comm.CommandType = CommandType.Text
                        ' If reading fails partway, the companies read so far stay in m_Aziende,
                        ' and because the list is then non-empty the query is not run again.
                        Dim dr As SqlClient.SqlDataReader = comm.ExecuteReader
                        Do While dr.Read()
                            ' Every field is trimmed. Each company also gets the shared directory,
                            ' base connection string, timeout and debug flag.
                            m_Aziende.Add(New GoAzienda(dr("Azienda").ToString.Trim, dr("RagSoc").ToString.Trim, dr("Iso").ToString.Trim, dr("PartitaIva").ToString.Trim, dr("CodFiscale").ToString.Trim, dr("NomeDb").ToString.Trim, m_DirProgrammi, m_ConnectionString, m_CommandTimeout, m_Debug))
                        Loop
                        dr.Close()
                    End Using
                End Using
            End If
            ' Each company's MQTT machines are handled before its OPC UA machines.
            For Each Azienda As GoAzienda In m_Aziende
                ElaboraDriverMqtt(Azienda)
                ElaboraDriverOpcUa(Azienda)
            Next
        Catch ex As Exception
            EventLog.WriteEntry("CaldaNex-Error - ServiceTimerFired: " & ex.Message)
        End Try
        'Attivo il timer
        m_Timer.Change(m_ScanTime, Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Runs in two phases. It first reads the driver '03' machines that have a non-blank broker
    ''' host. Each new JTab gets a cached GoPlusMesMqtt with its subscriptions loaded. A known JTab
    ''' gets its Restart refreshed, plus a retried load if its last one failed. It then walks the
    ''' cached machines of this company to connect or restart them. A machine that later drops out
    ''' of the query stays cached and is still handled in the second phase.
    ''' </summary>
    Private Sub ElaboraDriverMqtt(ByRef Azienda As GoAzienda)
        If m_Debug Then
            EventLog.WriteEntry("CaldaNex-Debug (" & Azienda.Azienda & ") - Start ElaboraDriverMqtt")
        End If
        Try
            ' Targets the company's own database; the same string is stored in each new machine.
            Dim ConnectionString As String = m_ConnectionString & "Database=" & Azienda.NomeDb & ";"
            Using db As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString)
                db.Open()
                Dim strSql As String = ""
                strSql += "SELECT TabDes.JTab,"
                strSql += vbCrLf & "       TabDes.DesTab,"
                strSql += vbCrLf & "       MacchineOpeDrv03.BrokerHost,"
                strSql += vbCrLf & "       MacchineOpeDrv03.BrokerPort,"
                strSql += vbCrLf & "       MacchineOpeDrv03.MachineId,"
                strSql += vbCrLf & "       MacchineOpeDrv03.MachineType,"
                strSql += vbCrLf & "       MacchineOpeDrv03.ClientId,"
                strSql += vbCrLf & "       MacchineOpeDrv03.Restart"
                strSql += vbCrLf & "FROM   MacchineOpe"
                strSql += vbCrLf & "INNER  JOIN TabDes"
                ' TabDes rows of type 'MAO' provide the machine description (DesTab) for each
                ' JTab.
                strSql += vbCrLf & "ON     TabDes.TpTab = 'MAO'"
                strSql += vbCrLf & "AND    TabDes.JTab  = MacchineOpe.JTab"
                strSql += vbCrLf & "INNER  JOIN MacchineOpeDrv03"
                strSql += vbCrLf & "ON     MacchineOpeDrv03.JTab = MacchineOpe.JTab"
                strSql += vbCrLf & "WHERE  MacchineOpe.TpDriver        =  '03'"
                strSql += vbCrLf & "AND    MacchineOpeDrv03.BrokerHost <> ''"
                strSql += vbCrLf & "ORDER BY MacchineOpe.JTab"
                Using comm As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSql, db)
                    comm.CommandType = CommandType.Text
                    Dim dr As SqlClient.SqlDataReader = comm.ExecuteReader
                    Do While dr.Read()
                        Dim JTab As String = CType(dr("JTab"), String)
                        ' Example: company "01" with JTab "A1" gives "01|A1". The "|" lets the
                        ' second loop pick this company's machines by prefix.
                        Dim Key As String = Azienda.Azienda & "|" & JTab
                        If m_MesMqtt.ContainsKey(Key) Then
                            ' Known machines take Restart from the database on every pass. New
                            ' ones start with Restart False whatever the column holds, so their
                            ' first pass is a plain connect.
                            m_MesMqtt(Key).Restart = CType(dr("Restart"), Boolean)
                            ' A successful retry removes the machine from m_MqttReload, so the
                            ' second phase connects it in this same pass.
                            If m_MqttReload.Contains(m_MesMqtt(Key)) Then LoadMqttSubscriptions(Azienda, m_MesMqtt(Key))
                        Else
                            Dim MesMqtt As GoPlusMesMqtt = New GoPlusMesMqtt(Me) With {
                                .MachineCode = JTab,
                                .MachineName = CType(dr("DesTab"), String),
                                .BrokerHost = CType(dr("BrokerHost"), String),
                                .BrokerPort = CType(dr("BrokerPort"), Integer),
                                .MachineId = CType(dr("MachineId"), String),
                                .MachineType = CType(dr("MachineType"), String),
                                .ClientId = CType(dr("ClientId"), String),
                                .Restart = False,
                                .ConnectionString = ConnectionString
                            }
                            ' Cached before the subscription load, so a failed load still leaves
                            ' the machine stored and marked for reload.
                            m_MesMqtt.Add(Key, MesMqtt)
                            LoadMqttSubscriptions(Azienda, MesMqtt)
                        End If
                    Loop
                    dr.Close()
                End Using
            End Using
            ' Loops over this company's machines. A machine that is not connected is connected
            ' with the subscriptions it already has, unless their last load failed. A connected
            ' one with Restart set is disconnected, given a fresh subscription list and
            ' reconnected. An exception from any machine ends the loop for this call.
            For Each MacKey As String In m_MesMqtt.Keys
                ' The trailing "|" in an ordinal prefix test keeps company "1" from matching keys
                ' that belong to company "10".
                If Not MacKey.StartsWith(Azienda.Azienda & "|", StringComparison.Ordinal) Then Continue For
                Dim MesMqtt As GoPlusMesMqtt = m_MesMqtt(MacKey)
                If Not MesMqtt.IsConnected Then
                    'Non è connesso ad MqttServer: connessione
                    If m_MqttReload.Contains(MesMqtt) Then Continue For
                    If m_Debug Then
                        EventLog.WriteEntry("CaldaNex-Debug (" & Azienda.Azienda & ") - Mqtt Connect")
                    End If
                    ' Wait blocks the pass until the connect finishes; a failure arrives as an
                    ' AggregateException whose message is logged by the catch below.
                    MesMqtt.Connect().Wait()
                ElseIf MesMqtt.Restart Then
                    'Connesso ad MqttServer: se <Restart> disconnessione, aggiornamento liste lettura, connessione
                    If m_Debug Then
                        EventLog.WriteEntry("CaldaNex-Debug (" & Azienda.Azienda & ") - Mqtt Disonnect")
                    End If
                    ' Restart is not cleared in this method; its next value comes from the
                    ' database row on the next pass.
                    MesMqtt.Disconnect().Wait()
                    LoadMqttSubscriptions(Azienda, MesMqtt)
                    ' If the reload failed, the machine stays disconnected and the first phase of
                    ' the next pass retries the load.
                    If m_MqttReload.Contains(MesMqtt) Then Continue For
                    If m_Debug Then
                        EventLog.WriteEntry("CaldaNex-Debug (" & Azienda.Azienda & ") - Mqtt Reconnect")
                    End If
                    MesMqtt.Connect().Wait()
                End If
            Next
        Catch ex As Exception
            ' Only the exception message is logged; machines after the failing one wait for the
            ' next pass.
            EventLog.WriteEntry("CaldaNex-Error (" & Azienda.Azienda & ") - ElaboraDriverMqtt: " & ex.Message)
        End Try
        If m_Debug Then
            EventLog.WriteEntry("CaldaNex-Debug (" & Azienda.Azienda & ") - End ElaboraDriverMqtt")
        End If
    End Sub

    ''' <summary>
    ''' Same two-phase sync as ElaboraDriverMqtt, but for driver '04' machines with a non-blank
    ''' EndpointUrl. It adds a send step for each of the company's machines that the loop does not
    ''' skip.
    ''' </summary>
    Private Sub ElaboraDriverOpcUa(ByRef Azienda As GoAzienda)
        If m_Debug Then
            EventLog.WriteEntry("CaldaNex-Debug (" & Azienda.Azienda & ") - Start ElaboraDriverOpcUa")
        End If
        Try
            Dim ConnectionString As String = m_ConnectionString & "Database=" & Azienda.NomeDb & ";"
            Using db As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString)
                db.Open()
                Dim strSql As String = ""
                strSql += "SELECT TabDes.JTab,"
                strSql += vbCrLf & "       TabDes.DesTab,"
                strSql += vbCrLf & "       MacchineOpeDrv04.EndpointUrl,"
                strSql += vbCrLf & "       MacchineOpeDrv04.SecurityMode,"
                strSql += vbCrLf & "       MacchineOpeDrv04.SecurityPolicy,"
                strSql += vbCrLf & "       MacchineOpeDrv04.CertificateSize,"
                strSql += vbCrLf & "       MacchineOpeDrv04.MachineId,"
                strSql += vbCrLf & "       MacchineOpeDrv04.MachineType,"
                strSql += vbCrLf & "       MacchineOpeDrv04.IdUserName,"
                strSql += vbCrLf & "       MacchineOpeDrv04.IdPassword,"
                strSql += vbCrLf & "       MacchineOpeDrv04.Restart"
                strSql += vbCrLf & "FROM   MacchineOpe"
                strSql += vbCrLf & "INNER  JOIN TabDes"
                strSql += vbCrLf & "ON     TabDes.TpTab = 'MAO'"
                strSql += vbCrLf & "AND    TabDes.JTab  = MacchineOpe.JTab"
                strSql += vbCrLf & "INNER  JOIN MacchineOpeDrv04"
                strSql += vbCrLf & "ON     MacchineOpeDrv04.JTab = MacchineOpe.JTab"
                strSql += vbCrLf & "WHERE  MacchineOpe.TpDriver         =  '04'"
                strSql += vbCrLf & "AND    MacchineOpeDrv04.EndpointUrl <> ''"
                strSql += vbCrLf & "ORDER BY MacchineOpe.JTab"
                Using comm As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSql, db)
                    comm.CommandType = CommandType.Text
                    Dim dr As SqlClient.SqlDataReader = comm.ExecuteReader
                    Do While dr.Read()
                        Dim JTab As String = CType(dr("JTab"), String)
                        Dim Key As String = Azienda.Azienda & "|" & JTab
                        ' Same refresh and retry rules as the MQTT branch.
                        If m_MesOpcUa.ContainsKey(Key) Then
                            m_MesOpcUa(Key).Restart = CType(dr("Restart"), Boolean)
                            If m_OpcUaReload.Contains(m_MesOpcUa(Key)) Then LoadOpcUaSubscriptions(Azienda, m_MesOpcUa(Key))
                        Else
                            Dim MesOpcUa As GoPlusMesOpcUa = New GoPlusMesOpcUa(EventLog) With {
                                .MachineCode = JTab,
                                .MachineName = CType(dr("DesTab"), String),
                                .EndpointUrl = CType(dr("EndpointUrl"), String),
                                .SecurityMode = CType(dr("SecurityMode"), String),
                                .SecurityPolicy = CType(dr("SecurityPolicy"), String),
                                .CertificateSize = CType(dr("CertificateSize"), String),
                                .MachineId = CType(dr("MachineId"), String),
                                .MachineType = CType(dr("MachineType"), String),
                                .IdUserName = CType(dr("IdUserName"), String),
                                .IdPassword = CType(dr("IdPassword"), String),
                                .Restart = False,
                                .ConnectionString = ConnectionString
                            }
                            ' Cached before loading, as in the MQTT branch, so a failed load
                            ' leaves it marked in m_OpcUaReload.
                            m_MesOpcUa.Add(Key, MesOpcUa)
                            LoadOpcUaSubscriptions(Azienda, MesOpcUa)
                        End If
                    Loop
                    dr.Close()
                End Using
            End Using
            ' Same connect and restart rules as the MQTT loop. Pending values are then sent to
            ' each of the company's machines on each scan.
            For Each MacKey As String In m_MesOpcUa.Keys
                If Not MacKey.StartsWith(Azienda.Azienda & "|", StringComparison.Ordinal) Then Continue For
                Dim MesOpcUa As GoPlusMesOpcUa = m_MesOpcUa(MacKey)
                If Not MesOpcUa.IsConnected Then
                    'Non è connesso ad OpcuaServer: connessione
                    If m_OpcUaReload.Contains(MesOpcUa) Then Continue For
                    If m_Debug Then
                        EventLog.WriteEntry("CaldaNex-Debug (" & Azienda.Azienda & ") - OpcUa Connect")
                    End If
                    MesOpcUa.Connect().Wait()
                ElseIf MesOpcUa.Restart Then
                    'Connesso ad OpcuaServer: se <Restart> disconnessione, aggiornamento liste lettura, connessione
                    If m_Debug Then
                        EventLog.WriteEntry("CaldaNex-Debug (" & Azienda.Azienda & ") - OpcUa Disconnect")
                    End If
                    ' Followed at once by the subscription reload and reconnect below.
                    MesOpcUa.Disconnect()
                    LoadOpcUaSubscriptions(Azienda, MesOpcUa)
                    If m_OpcUaReload.Contains(MesOpcUa) Then Continue For
                    If m_Debug Then
                        EventLog.WriteEntry("CaldaNex-Debug (" & Azienda.Azienda & ") - OpcUa Reconnect")
                    End If
                    MesOpcUa.Connect().Wait()
                End If
                'Connesso ad OpcuaServer: invio dati da Mes
                InvioDatiDriverOpcUa(Azienda, MesOpcUa)
            Next
        Catch ex As Exception
            EventLog.WriteEntry("CaldaNex-Error (" & Azienda.Azienda & ") - ElaboraDriverOpcUa: " & ex.Message)
        End Try
        If m_Debug Then
            EventLog.WriteEntry("CaldaNex-Debug (" & Azienda.Azienda & ") - End ElaboraDriverOpcUa")
        End If
    End Sub

    ''' <summary>
    ''' Replaces the machine's subscription list with the NodeId rows returned by
    ''' sp_MacchineOpeMes_Query for its JTab. Success takes the machine out of m_MqttReload and
    ''' failure puts it in; since that is a HashSet, repeated failures add no duplicates and
    ''' removing an absent machine does nothing.
    ''' </summary>
    Private Sub LoadMqttSubscriptions(ByRef Azienda As GoAzienda, ByRef MesMqtt As GoPlusMesMqtt)
        Try
            Dim ConnectionString As String = m_ConnectionString & "Database=" & Azienda.NomeDb & ";"
            ' The list is cleared before reading, so a failed query leaves the machine with an
            ' empty or partial list. The error is logged and the machine is kept for another
            ' load; it is not connected until a load succeeds.
            MesMqtt.Subscriptions.Clear()
            Using db As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString)
                db.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("sp_MacchineOpeMes_Query", db)
                    cmd.CommandType = CommandType.StoredProcedure
                    With cmd
                        ' The parameter's size of 4 cuts a longer MachineCode to 4 characters
                        ' before it is sent.
                        .Parameters.Add("JTab", SqlDbType.VarChar, 4)
                        .Parameters("JTab").Direction = ParameterDirection.Input
                        .Parameters("JTab").Value = MesMqtt.MachineCode
                    End With
                    Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    Do While dr.Read()
                        ' A NULL NodeId makes CStr throw, which counts as a failed load.
                        MesMqtt.Subscriptions.Add(CStr(dr("NodeId")))
                    Loop
                    dr.Close()
                End Using
            End Using
            m_MqttReload.Remove(MesMqtt)
        Catch ex As Exception
            m_MqttReload.Add(MesMqtt)
            EventLog.WriteEntry("CaldaNex-Error (" & Azienda.Azienda & ") - LoadMqttSubscriptions: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' OPC UA twin of LoadMqttSubscriptions, reading the same procedure and updating m_OpcUaReload.
    ''' </summary>
    Private Sub LoadOpcUaSubscriptions(ByRef Azienda As GoAzienda, ByRef MesOpcUa As GoPlusMesOpcUa)
        Try
            Dim ConnectionString As String = m_ConnectionString & "Database=" & Azienda.NomeDb & ";"
            ' Same rule as for MQTT: after a failed query the machine is not connected, nor
            ' sent values, until a load succeeds.
            MesOpcUa.Subscriptions.Clear()
            Using db As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString)
                db.Open()
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("sp_MacchineOpeMes_Query", db)
                    cmd.CommandType = CommandType.StoredProcedure
                    With cmd
                        .Parameters.Add("JTab", SqlDbType.VarChar, 4)
                        .Parameters("JTab").Direction = ParameterDirection.Input
                        .Parameters("JTab").Value = MesOpcUa.MachineCode
                    End With
                    Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    Do While dr.Read()
                        MesOpcUa.Subscriptions.Add(CStr(dr("NodeId")))
                    Loop
                    dr.Close()
                End Using
            End Using
            ' Removing the machine here lets the second phase connect it and send it values in the
            ' same pass.
            m_OpcUaReload.Remove(MesOpcUa)
        Catch ex As Exception
            m_OpcUaReload.Add(MesOpcUa)
            EventLog.WriteEntry("CaldaNex-Error (" & Azienda.Azienda & ") - LoadOpcUaSubscriptions: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs sp_MacchineOpeDrv04_Write for the machine's JTab and writes each returned
    ''' NodeId/VarValue pair to the machine. The reader stays open during confirmation, which
    ''' therefore uses its own connection, because one connection cannot run another command while a
    ''' reader is open on it.
    ''' </summary>
    Private Sub InvioDatiDriverOpcUa(ByRef Azienda As GoAzienda, ByRef Item As GoPlusMesOpcUa)
        Dim ConnectionString As String = m_ConnectionString & "Database=" & Azienda.NomeDb & ";"
        Using db As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString)
            db.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("sp_MacchineOpeDrv04_Write", db)
                cmd.CommandType = CommandType.StoredProcedure
                With cmd
                    .Parameters.Add("JTab", SqlDbType.VarChar, 4)
                    .Parameters("JTab").Direction = ParameterDirection.Input
                    .Parameters("JTab").Value = Item.MachineCode
                End With
                ' No CommandTimeout is set on this command, so the SqlCommand default of 30
                ' seconds applies.
                Dim Reader As SqlDataReader = cmd.ExecuteReader()
                While Reader.Read()
                    ' A row is confirmed only when WriteNode reports it sent; one not sent (the
                    ' machine offline) stays pending for the next scan. If the confirmation
                    ' throws, the rest of this reader is not processed in this call, and the
                    ' exception reaches the catch in ElaboraDriverOpcUa.
                    If Item.WriteNode(Reader("NodeId").ToString(), Reader("VarValue").ToString()) Then
                        ' The open reader is passed on so the confirmation can read JMacOpe,
                        ' NodeId, VarValue and RigaId from the current row.
                        ConfermaInvioDatiDriverOpcUa(Azienda, ConnectionString, Reader)
                    End If
                End While
                Reader.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Records a successful write in two steps on a fresh connection: a data row via
    ''' sp_MacchineOpeMesData_Ins, then an update of the work line via sp_DocTesLav_Upd. The two
    ''' calls are not in one transaction, so if the second throws, the inserted row remains.
    ''' </summary>
    Private Sub ConfermaInvioDatiDriverOpcUa(ByRef Azienda As GoAzienda, ByVal ConnectionString As String, ByRef Reader As SqlDataReader)
        ' Now is read once so both procedures get the same date and time.
        Dim Adesso As DateTime = Now
        ' Packs the date as YYYYMMDD digits: year times 10000, plus month times 100, plus day.
        Dim MesDate As Integer = Adesso.Year * 10000 + Adesso.Month * 100 + Adesso.Day
        ' Packs the time the same way as HHMMSS; 09:05:03 gives 9*10000 + 5*100 + 3 = 90503.
        Dim MesTime As Integer = Adesso.Hour * 10000 + Adesso.Minute * 100 + Adesso.Second
        Using db As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnectionString)
            db.Open()
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("sp_MacchineOpeMesData_Ins", db)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = Azienda.CommandTimeout
                With cmd
                    .Parameters.Add("JTab", SqlDbType.VarChar, 4)
                    .Parameters("JTab").Direction = ParameterDirection.Input
                    ' The machine code here comes from the reader's JMacOpe column, not from the
                    ' machine object.
                    .Parameters("JTab").Value = Reader("JMacOpe")
                    .Parameters.Add("NodeId", SqlDbType.VarChar, 300)
                    .Parameters("NodeId").Direction = ParameterDirection.Input
                    .Parameters("NodeId").Value = Reader("NodeId")
                    .Parameters.Add("MesDate", SqlDbType.Int)
                    .Parameters("MesDate").Direction = ParameterDirection.Input
                    .Parameters("MesDate").Value = MesDate
                    .Parameters.Add("MesTime", SqlDbType.Int)
                    .Parameters("MesTime").Direction = ParameterDirection.Input
                    .Parameters("MesTime").Value = MesTime
                    .Parameters.Add("MesValue", SqlDbType.VarChar, 150)
                    .Parameters("MesValue").Direction = ParameterDirection.Input
                    .Parameters("MesValue").Value = Reader("VarValue")
                    .Parameters.Add("MesValueDate", SqlDbType.Int)
                    .Parameters("MesValueDate").Direction = ParameterDirection.Input
                    ' MesValueDate and MesValueTime are both sent as 0.
                    .Parameters("MesValueDate").Value = 0
                    .Parameters.Add("MesValueTime", SqlDbType.Int)
                    .Parameters("MesValueTime").Direction = ParameterDirection.Input
                    .Parameters("MesValueTime").Value = 0
                    .ExecuteNonQuery()
                End With
            End Using
            Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("sp_DocTesLav_Upd", db)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = Azienda.CommandTimeout
                With cmd
                    ' Only RigaId, JMacOpe, DFine, TFine and DesStato carry values from this send;
                    ' every other parameter gets a fixed constant.
                    .Parameters.Add("RigaId", SqlDbType.Int)
                    .Parameters("RigaId").Direction = ParameterDirection.Input
                    .Parameters("RigaId").Value = Reader("RigaId")
                    .Parameters.Add("DocId", SqlDbType.Int)
                    .Parameters("DocId").Direction = ParameterDirection.Input
                    .Parameters("DocId").Value = 0
                    .Parameters.Add("JMacOpe", SqlDbType.VarChar, 4)
                    .Parameters("JMacOpe").Direction = ParameterDirection.Input
                    .Parameters("JMacOpe").Value = Reader("JMacOpe")
                    .Parameters.Add("DInvio", SqlDbType.Int)
                    .Parameters("DInvio").Direction = ParameterDirection.Input
                    .Parameters("DInvio").Value = -1
                    .Parameters.Add("PInvio", SqlDbType.SmallInt)
                    .Parameters("PInvio").Direction = ParameterDirection.Input
                    .Parameters("PInvio").Value = -1
                    .Parameters.Add("Ca", SqlDbType.VarChar, 30)
                    .Parameters("Ca").Direction = ParameterDirection.Input
                    .Parameters("Ca").Value = ""
                    .Parameters.Add("YLotto", SqlDbType.VarChar, 30)
                    .Parameters("YLotto").Direction = ParameterDirection.Input
                    .Parameters("YLotto").Value = ""
                    .Parameters.Add("QtProd", SqlDbType.Decimal)
                    .Parameters("QtProd").Direction = ParameterDirection.Input
                    ' Precision 18 and scale 5 declare the decimal type for the QtProd parameter.
                    .Parameters("QtProd").Precision = 18
                    .Parameters("QtProd").Scale = 5
                    .Parameters("QtProd").Value = -1
                    .Parameters.Add("DInizio", SqlDbType.Int)
                    .Parameters("DInizio").Direction = ParameterDirection.Input
                    .Parameters("DInizio").Value = -1
                    .Parameters.Add("TInizio", SqlDbType.Int)
                    .Parameters("TInizio").Direction = ParameterDirection.Input
                    .Parameters("TInizio").Value = -1
                    .Parameters.Add("DFine", SqlDbType.Int)
                    .Parameters("DFine").Direction = ParameterDirection.Input
                    ' DFine and TFine get the same packed values stored by the insert above.
                    .Parameters("DFine").Value = MesDate
                    .Parameters.Add("TFine", SqlDbType.Int)
                    .Parameters("TFine").Direction = ParameterDirection.Input
                    .Parameters("TFine").Value = MesTime
                    .Parameters.Add("DesStato", SqlDbType.VarChar, 50)
                    .Parameters("DesStato").Direction = ParameterDirection.Input
                    .Parameters("DesStato").Value = "DATI RICEVUTI DALLA MACCHINA"
                    .ExecuteNonQuery()
                End With
            End Using
        End Using
    End Sub

    'UserService esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The designer's component container is disposed before the base class, and the Finally
        ' makes sure the base Dispose runs even if that throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Il punto di ingresso principale del processo
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' The process hosts a single service instance, built here.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' All'interno di uno stesso processo è possibile eseguire più servizi NT
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New CaldaNex}

        ' Run hands the instances to the service control manager and blocks until they stop.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Richiesto da Progettazione componenti
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione componenti
    'Può essere modificata in Progettazione componenti.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

End Class
