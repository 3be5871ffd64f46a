Imports Opc.Ua
Imports Opc.Ua.Configuration
Imports Opc.Ua.Client
Imports System.Data.SqlClient


Public Class GoPlusMesOpcUa

    Public Subscriptions As New List(Of String)
    'Private

    Private m_EndpointUrl As String = ""
    ''' <summary>
    ''' Read only by Connect: "S" selects Sign and "E" selects SignAndEncrypt. Any other value,
    ''' including this default "N", gives no message security.
    ''' </summary>
    Private m_SecurityMode As String = "N"
    ''' <summary>
    ''' Read only by Connect: "N" forces the None policy, "0" Basic128Rsa15 and "1" Basic256. Any
    ''' other value keeps the policy that CoreClientUtils.SelectEndpoint picked.
    ''' </summary>
    Private m_SecurityPolicy As String = "N"
    ''' <summary>
    ''' "1" makes Connect use 1024-bit keys, while "2" or any other value gives 2048. Only "1" and
    ''' "2" also set MinimumCertificateKeySize.
    ''' </summary>
    Private m_CertificateSize As String = "N"
    ''' <summary>
    ''' Sent as the JTab parameter of every row OnNotification stores, where it is declared
    ''' VarChar(4).
    ''' </summary>
    Private m_MachineCode As String = ""
    ''' <summary>
    ''' Put into every event log entry this class writes, between "CaldaNex - " and the operation
    ''' name.
    ''' </summary>
    Private m_MachineName As String = ""
    Private m_MachineId As String = ""
    ''' <summary>
    ''' Only "01" makes OnNotification also read the value of TOOLSTARTTIME and TOOLENDTIME nodes as
    ''' a date and time. With the default "00" those two columns stay at 0.
    ''' </summary>
    Private m_MachineType As String = "00"
    ''' <summary>
    ''' When empty, Connect opens the session with no user identity, and m_IdPassword is not read.
    ''' </summary>
    Private m_IdUserName As String = ""
    Private m_IdPassword As String = ""
    Private m_Restart As Boolean = False
    ''' <summary>
    ''' OnNotification opens a fresh SqlConnection with this string for each notification.
    ''' </summary>
    Private m_ConnectionString As String = ""
    ''' <summary>
    ''' Untyped log object: every use first checks it for Nothing and then calls WriteEntry with one
    ''' string, so with no log given all logging is skipped.
    ''' </summary>
    Private m_EventLog

    ''' <summary>
    ''' Set by Connect and cleared by Disconnect. WriteNode and IsConnected read it.
    ''' </summary>
    Private m_OpcUaSession As Session
    ''' <summary>
    ''' Created in Connect. It holds the monitored items whose notifications reach OnNotification.
    ''' </summary>
    Private m_OpcUaSubscription As Subscription

    ''' <summary>
    ''' Only the passed reference is kept. Without an argument the object logs nothing.
    ''' </summary>
    Public Sub New(Optional ByRef EventLog As Object = Nothing)
        m_EventLog = EventLog
    End Sub

    ''' <summary>
    ''' Returns True when the server answered the write, False when it was not sent (no session, or
    ''' an error, which is logged).
    ''' </summary>
    Public Function WriteNode(OpcNodeId As String, OpcValue As Object) As Boolean
        ' Step counter that goes into the error entry, so a failure points to the stage that
        ' threw. For example "(8)" is the Write call, which is also where a Nothing session ends
        ' up.
        Dim Fase As Int16 = 0
        Try
            Fase = 1
            Dim nodesToWrite As New WriteValueCollection()

            Fase = 2
            Dim ws As New WriteValue()
            Fase = 3
            ' NodeId(String) parses the id text, so a malformed id throws here and is logged with
            ' step 3.
            ws.NodeId = New NodeId(OpcNodeId)
            ws.AttributeId = Attributes.Value
            Fase = 4
            ws.Value = New DataValue()
            ' The value is sent with the .NET type the caller passed. No conversion to the node's
            ' data type is done here.
            ws.Value.Value = OpcValue
            Fase = 5
            nodesToWrite.Add(ws)

            Fase = 6
            ' Write the node attributes
            Dim requestHeader As RequestHeader = New RequestHeader()
            ' Asks the server to return every diagnostic detail together with the status codes.
            requestHeader.ReturnDiagnostics = DiagnosticsMasks.All

            Fase = 7
            Dim results As StatusCodeCollection = Nothing
            Dim diagnosticInfos As DiagnosticInfoCollection = Nothing

            Fase = 8
            ' Synchronous service call on the session. If m_OpcUaSession is Nothing it throws, the
            ' Catch logs step 8, and the function returns False.
            m_OpcUaSession.Write(requestHeader, nodesToWrite, results, diagnosticInfos)

            Fase = 9
            ' Display the results.
            If Not m_EventLog Is Nothing Then
                ' Only one node is written, so results holds at most one status code. That code is
                ' written to the log but not compared with Good.
                If results.Count <> 0 Then
                    m_EventLog.WriteEntry("CaldaNex - " & m_MachineName & " - OpcUa-Write - Dati inviati: " & results.Item(0).Code.ToString & " - " & OpcValue.ToString & " - " & OpcNodeId)
                Else
                    m_EventLog.WriteEntry("CaldaNex - " & m_MachineName & " - OpcUa-Write - Dati non inviati")
                End If
            End If
            ' True only means a status came back. Whether that status reports success is visible
            ' only in the logged code.
            Return results.Count <> 0

        Catch ex As Exception
            If Not m_EventLog Is Nothing Then m_EventLog.WriteEntry("CaldaNex - " & m_MachineName & " - OpcUa-Write Error: (" & Fase.ToString & ") " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' After a successful Close the field is cleared, so IsConnected returns False and WriteNode
    ''' fails at step 8. If Close throws, the old session stays in the field and the error is
    ''' logged.
    ''' </summary>
    Public Sub Disconnect()
        Try
            If Not m_OpcUaSession Is Nothing Then
                m_OpcUaSession.Close()
                m_OpcUaSession = Nothing
            End If
        Catch ex As Exception
            If Not m_EventLog Is Nothing Then m_EventLog.WriteEntry("CaldaNex - " & m_MachineName & " - OpcUa-Disconnect Error: " & ex.Message)
        End Try
    End Sub

#Region "Prop"
    ''' <summary>
    ''' These write-only properties just store values that Connect and OnNotification read later.
    ''' They take effect only if they are set before Connect runs.
    ''' </summary>
    Public WriteOnly Property EndpointUrl As String
        Set(value As String)
            m_EndpointUrl = value
        End Set
    End Property

    Public WriteOnly Property SecurityMode As String
        Set(value As String)
            m_SecurityMode = value
        End Set
    End Property

    Public WriteOnly Property SecurityPolicy As String
        Set(value As String)
            m_SecurityPolicy = value
        End Set
    End Property
    Public WriteOnly Property CertificateSize As String
        Set(value As String)
            m_CertificateSize = value
        End Set
    End Property

    Public Property MachineCode As String
        Get
            Return m_MachineCode
        End Get
        Set(ByVal value As String)
            m_MachineCode = value
        End Set
    End Property

    Public Property MachineName As String
        Get
            Return m_MachineName
        End Get
        Set(ByVal value As String)
            m_MachineName = value
        End Set
    End Property

    Public WriteOnly Property MachineId As String
        Set(value As String)
            m_MachineId = value
        End Set
    End Property
    Public WriteOnly Property MachineType As String
        Set(value As String)
            m_MachineType = value
        End Set
    End Property
    Public WriteOnly Property IdUserName As String
        Set(ByVal value As String)
            m_IdUserName = value
        End Set
    End Property

    Public WriteOnly Property IdPassword As String
        Set(ByVal value As String)
            m_IdPassword = value
        End Set
    End Property
    Public Property Restart As Boolean
        Get
            Return m_Restart
        End Get
        Set(ByVal value As Boolean)
            m_Restart = value
        End Set
    End Property
    Public WriteOnly Property ConnectionString As String
        Set(ByVal value As String)
            m_ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' False before Connect, after Disconnect, or when Connect failed before Session.Create
    ''' returned. Otherwise it reports the session's own Connected flag.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            If m_OpcUaSession Is Nothing Then
                Return False
            Else
                Return m_OpcUaSession.Connected
            End If
        End Get
    End Property
#End Region

#Region "Events"
    ''' <summary>
    ''' Accepts the certificate only for the errors BadCertificateUntrusted and
    ''' BadCertificateTimeInvalid. For any other error e.Accept is left unchanged.
    ''' </summary>
    Private Sub CertificateValidationCallBack(sender As CertificateValidator, e As CertificateValidationEventArgs)
        If e.Error.StatusCode = StatusCodes.BadCertificateUntrusted Or e.Error.StatusCode = StatusCodes.BadCertificateTimeInvalid Then
            e.Accept = True
        End If
    End Sub

    ''' <summary>
    ''' Handler attached in Connect to each monitored item. Each call inserts exactly one row
    ''' through sp_MacchineOpeMesData_Ins. Any exception is logged with its step number and
    ''' swallowed, so later notifications are still handled.
    ''' </summary>
    Private Sub OnNotification(Item As MonitoredItem, e As MonitoredItemNotificationEventArgs)
        ' These start values are what get stored when a notification brings no value: an empty
        ' MesValue and zero dates and times.
        Dim ItemNodeId As String = ""
        Dim GoDateValue As Integer = 0
        Dim GoTimeValue As Integer = 0
        Dim MesValue As String = ""
        Dim GoDateMesValue As Integer = 0
        Dim GoTimeMesValue As Integer = 0

        Dim Fase As Int16 = 0
        Try

            Fase = 1
            ' The node id text is what gets stored, in the NodeId parameter declared VarChar(300).
            ItemNodeId = Item.StartNodeId.ToString

            Fase = 2
            ' Each queued value overwrites the variables set by the previous one, so only the last
            ' value's text and ServerTimestamp reach the database.
            For Each value As DataValue In Item.DequeueValues

                Fase = 3
                If Not value Is Nothing Then
                    ' A value whose Value is Nothing keeps the previous MesValue, but its
                    ' timestamp still replaces the earlier one.
                    If Not value.Value Is Nothing Then
                        MesValue = value.Value.ToString
                    End If
                    Fase = 4
                    ' The server timestamp goes through CaldaNexModule helpers, which produce the
                    ' integer date and time stored as MesDate and MesTime.
                    GoDateValue = CaldaNexModule.TextDateToGoData(value.ServerTimestamp)
                    Fase = 5
                    GoTimeValue = CaldaNexModule.TextDateToGoTimeLong(value.ServerTimestamp)
                    Fase = 6
                End If

            Next

            Fase = 7
            Select Case m_MachineType
                Case "01"
                    ' The node name comes from CaldaNexModule.GetNodeName and is upper-cased, so
                    ' this match ignores case.
                    Select Case CaldaNexModule.GetNodeName(ItemNodeId).ToUpper
                        Case "TOOLSTARTTIME", "TOOLENDTIME"
                            Fase = 8
                            ' For these two nodes the value text is converted the same way as the
                            ' timestamp, into MesValueDate and MesValueTime. For every other node
                            ' both stay 0.
                            GoDateMesValue = CaldaNexModule.TextDateToGoData(MesValue)
                            Fase = 9
                            GoTimeMesValue = CaldaNexModule.TextDateToGoTimeLong(MesValue)
                            Fase = 10
                    End Select
            End Select

            Fase = 11
            ' A new connection is opened and disposed for each notification. Using closes the
            ' connection and the command even when ExecuteNonQuery throws, in which case the error
            ' is logged with step 11.
            Using connection As SqlConnection = New SqlConnection(m_ConnectionString)
                connection.Open()

                Using command As SqlCommand = New SqlCommand("sp_MacchineOpeMesData_Ins", connection)
                    command.CommandType = CommandType.StoredProcedure
                    With command
                        ' The parameter names must match those of the stored procedure. The
                        ' declared sizes bound the text sent: 4 characters for JTab, 300 for
                        ' NodeId and 150 for MesValue.
                        .Parameters.Add("JTab", SqlDbType.VarChar, 4)
                        .Parameters("JTab").Direction = ParameterDirection.Input
                        .Parameters("JTab").Value = m_MachineCode

                        .Parameters.Add("NodeId", SqlDbType.VarChar, 300)
                        .Parameters("NodeId").Direction = ParameterDirection.Input
                        .Parameters("NodeId").Value = ItemNodeId

                        .Parameters.Add("MesDate", SqlDbType.Int)
                        .Parameters("MesDate").Direction = ParameterDirection.Input
                        .Parameters("MesDate").Value = GoDateValue

                        .Parameters.Add("MesTime", SqlDbType.Int)
                        .Parameters("MesTime").Direction = ParameterDirection.Input
                        .Parameters("MesTime").Value = GoTimeValue

                        .Parameters.Add("MesValue", SqlDbType.VarChar, 150)
                        .Parameters("MesValue").Direction = ParameterDirection.Input
                        .Parameters("MesValue").Value = MesValue

                        .Parameters.Add("MesValueDate", SqlDbType.Int)
                        .Parameters("MesValueDate").Direction = ParameterDirection.Input
                        .Parameters("MesValueDate").Value = GoDateMesValue

                        .Parameters.Add("MesValueTime", SqlDbType.Int)
                        .Parameters("MesValueTime").Direction = ParameterDirection.Input
                        .Parameters("MesValueTime").Value = GoTimeMesValue
                        ' Insert only: no output parameter or result set is read.
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

            Fase = 12
        Catch ex As Exception
            If Not m_EventLog Is Nothing Then m_EventLog.WriteEntry("CaldaNex - " & m_MachineName & " - OpcUa-OnNotification Error: (" & Fase.ToString & ") " & ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Runs in this order: build the security and application configuration, check the certificate,
    ''' pick the endpoint, open the session, then create one monitored item per entry of
    ''' Subscriptions. Any exception stops the sequence and is only logged, so the task completes
    ''' normally and callers must check IsConnected.
    ''' </summary>
    Public Async Function Connect() As Task

        Try

            Dim appconfig As SecurityConfiguration = New SecurityConfiguration()
            Dim m_applicationConfiguration As ApplicationConfiguration = New ApplicationConfiguration()
            Dim m_application As ApplicationInstance = New ApplicationInstance()

            ' Configure Certificate Store
            With appconfig
                ' The client's own certificate lives in a directory store under
                ' CommonApplicationData with subject CaldaNex. CheckApplicationInstanceCertificate
                ' below looks it up there.
                appconfig.ApplicationCertificate = New CertificateIdentifier() With {
                    .StoreType = "Directory",
                    .StorePath = "%CommonApplicationData%\OPC Foundation\CertificateStores\MachineDefault",
                    .SubjectName = "CaldaNex"
                }

                .TrustedIssuerCertificates = New CertificateTrustList() With {
                    .StoreType = "Directory",
                    .StorePath = "%CommonApplicationData%\OPC Foundation\CertificateStores\UA Certificate Authorities"
                }

                .TrustedPeerCertificates = New CertificateTrustList() With {
                    .StoreType = "Directory",
                    .StorePath = "%CommonApplicationData%\OPC Foundation\CertificateStores\UA Applications"
                }
                .RejectedCertificateStore = New CertificateTrustList() With {
                    .StoreType = "Directory",
                    .StorePath = "%CommonApplicationData%\OPC Foundation\CertificateStores\RejectedCertificates"
                }

                ' Server certificates missing from the trusted stores are accepted, SHA1-signed
                ' certificates are allowed, and nonce validation errors do not stop the
                ' connection.
                .AutoAcceptUntrustedCertificates = True
                .SuppressNonceValidationErrors = True
                .RejectSHA1SignedCertificates = False
            End With

            ' 2048 stays the key size for every m_CertificateSize except "1". For values other
            ' than "1" and "2", MinimumCertificateKeySize keeps the library default.
            Dim CertificateSize As Integer = 2048
            Select Case m_CertificateSize
                Case "1"
                    ' legacy
                    CertificateSize = 1024
                    appconfig.MinimumCertificateKeySize = 1024
                Case "2"
                    CertificateSize = 2048
                    appconfig.MinimumCertificateKeySize = 2048
            End Select

            ' configure the application.
            With m_applicationConfiguration
                .ApplicationName = "CaldaNex"
                ' The URI embeds the host name, so it differs per machine. For example, host PC1
                ' gives urn:PC1:MyHomework.
                .ApplicationUri = Utils.Format("urn:{0}:MyHomework", System.Net.Dns.GetHostName())
                .ApplicationType = ApplicationType.Client
                .SecurityConfiguration = appconfig
                .TransportConfigurations = New TransportConfigurationCollection()
                ' Service calls time out after 15000 ms, and sessions default to a 60000 ms
                ' timeout.
                .TransportQuotas = New TransportQuotas With {.OperationTimeout = 15000}
                .ClientConfiguration = New ClientConfiguration With {.DefaultSessionTimeout = 60000}
                .TraceConfiguration = New TraceConfiguration()
            End With

            ' Awaited before the configuration is handed to the application instance and to
            ' Session.Create, both of which use it.
            Await m_applicationConfiguration.Validate(ApplicationType.Client)

            ' Initializer per connessione OPCUA
            With m_application
                .ApplicationName = "CaldaNex"
                .ApplicationType = ApplicationType.Client
                .ApplicationConfiguration = m_applicationConfiguration
            End With

            ' Checks the application certificate in the MachineDefault store, passing
            ' CertificateSize as the key size.
            Await m_application.CheckApplicationInstanceCertificate(False, CertificateSize)

            ' create the endpoint description.
            Dim endpointDescription As EndpointDescription = CoreClientUtils.SelectEndpoint(m_EndpointUrl, True)

            ' Adds a UserName token policy to the endpoint, so a user name identity can be offered
            ' even if the discovered endpoint listed none.
            endpointDescription.UserIdentityTokens.Add(New UserTokenPolicy(UserTokenType.UserName) With {
                .PolicyId = "username_basic128",
                .SecurityPolicyUri = "http://opcfoundation.org/UA/SecurityPolicy#Basic128Rsa15"
            })

            ' Always overwrites the mode SelectEndpoint chose.
            Select Case m_SecurityMode
                Case "S"
                    endpointDescription.SecurityMode = MessageSecurityMode.Sign
                Case "E"
                    endpointDescription.SecurityMode = MessageSecurityMode.SignAndEncrypt
                Case Else
                    endpointDescription.SecurityMode = MessageSecurityMode.None
            End Select

            ' Unlike the mode, the policy URI is overwritten only for "N", "0" and "1". Other
            ' codes keep the discovered policy, which can then be paired with a mode from the
            ' Select above.
            Select Case m_SecurityPolicy
                Case "N"
                    endpointDescription.SecurityPolicyUri = "http://opcfoundation.org/UA/SecurityPolicy#None"
                Case "0"
                    endpointDescription.SecurityLevel = CByte(1)

                    endpointDescription.SecurityPolicyUri = "http://opcfoundation.org/UA/SecurityPolicy#Basic128Rsa15"
                Case "1"
                    endpointDescription.SecurityLevel = CByte(1)

                    endpointDescription.SecurityPolicyUri = "http://opcfoundation.org/UA/SecurityPolicy#Basic256"
            End Select

            '  create the endpoint configuration (use the application configuration to provide default values).
            Dim endpointConfiguration As EndpointConfiguration = EndpointConfiguration.Create(m_applicationConfiguration)
            ' No endpoint collection is given, so the endpoint takes its defaults from the
            ' configuration built above.
            Dim endpoint As ConfiguredEndpoint = New ConfiguredEndpoint(Nothing, endpointDescription, endpointConfiguration)

            ' set the user identity.
            Dim Utente As UserIdentity = Nothing

            ' With an empty user name Utente stays Nothing, and the session is opened with no user
            ' identity.
            If Not String.IsNullOrEmpty(m_IdUserName) Then
                Utente = New UserIdentity(m_IdUserName, m_IdPassword)
            End If

            ' False skips refreshing the endpoint before connecting, the empty string is the
            ' session name, and 60000 is the session timeout in ms.
            m_OpcUaSession = Await Session.Create(m_applicationConfiguration, endpoint, False, "", 60000, Utente, Nothing)

            ' create the subscription.
            m_OpcUaSubscription = New Subscription(m_OpcUaSession.DefaultSubscription) With {
                .PublishingEnabled = True,
                .PublishingInterval = 1000
            }

            ' add the subscription to the session.
            m_OpcUaSession.AddSubscription(m_OpcUaSubscription)

            ' add the new nodes to the subscription.
            For Each Current As String In Subscriptions
                ' create the monitored item based on the current filter settings.
                Dim monitoredItem As MonitoredItem = New MonitoredItem With {
                    .AttributeId = Attributes.Value,
                    .MonitoringMode = MonitoringMode.Reporting,
                    .DisplayName = GetNodeName(Current),
                    .StartNodeId = Current,
                    .SamplingInterval = 1000,
                    .QueueSize = 0,
                    .DiscardOldest = True
                }

                ' set the notification callback.
                AddHandler monitoredItem.Notification, AddressOf OnNotification

                ' add the item to the subscription.
                m_OpcUaSubscription.AddItem(monitoredItem)
            Next

            ' Items reach the server only through this call, so it must follow every AddItem.
            ' Values are then published about every 1000 ms to OnNotification.
            m_OpcUaSubscription.Create()


        Catch ex As Exception
            ' The session may already be assigned when a later step fails, so IsConnected can be
            ' True while no item is monitored.
            If Not m_EventLog Is Nothing Then m_EventLog.WriteEntry("CaldaNex - " & m_MachineName & " - OpcUa-Connect Error: " & ex.Message)
        End Try
    End Function

End Class
