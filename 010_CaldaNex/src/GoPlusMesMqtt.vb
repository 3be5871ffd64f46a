' Wraps an MQTT client that connects to a broker, subscribes to the topics in Subscriptions each
' time a connection opens, and stores every incoming message in SQL Server through the stored
' procedure sp_MacchineOpeMesData_Ins. The write-only properties must be set before Connect, which
' creates the client, registers the handlers and opens the connection. The other methods all use
' the client that Connect creates. Every public operation catches its own exceptions and reports
' them through the optional event log object, so callers never see failures and must check
' IsConnected instead.
Imports System.Threading.Tasks
Imports MQTTnet
Imports MQTTnet.Client.Options
Imports MQTTnet.Client.Disconnecting
Imports MQTTnet.Client.Connecting
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports MQTTnet.Client.Subscribing
Imports MQTTnet.Client.Unsubscribing
Imports MQTTnet.Client.Publishing
Imports MQTTnet.Client

Public Class GoPlusMesMqtt

    Public WriteOnly Property BrokerHost As String
        Set(value As String)
            m_BrokerHost = value
        End Set
    End Property
    Public WriteOnly Property BrokerPort As Integer
        Set(value As Integer)
            m_BrokerPort = value
        End Set
    End Property
    Public Property MachineCode As String
        Get
            Return m_MachineCode
        End Get
        Set(value As String)
            m_MachineCode = value
        End Set
    End Property
    Public Property MachineName As String
        Get
            Return m_MachineName
        End Get
        Set(value As String)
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
    Public WriteOnly Property ClientId As String
        Set(value As String)
            m_ClientId = value
        End Set
    End Property

    Public WriteOnly Property IdUserName As String
        Set(value As String)
            m_IdUserName = value
        End Set
    End Property

    Public WriteOnly Property IdPassword As String
        Set(value As String)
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
        Set(value As String)
            m_ConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' Returns False before Connect has created a client.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If m_Client Is Nothing Then
                Return False
            Else
                Return m_Client.IsConnected
            End If
        End Get
    End Property

    ''' <summary>
    ''' Topics to subscribe on every connect and unsubscribe in Disconnect. Changes made while
    ''' connected only take effect on the next connection.
    ''' </summary>
    Public Subscriptions As New List(Of String)

    Private m_BrokerHost As String = ""
    ''' <summary>
    ''' 1883 is the standard unencrypted MQTT port.
    ''' </summary>
    Private m_BrokerPort As Integer = 1883
    Private m_MachineCode As String = ""
    Private m_MachineName As String = ""
    Private m_MachineId As String = ""
    ''' <summary>
    ''' With the default "00", MessageReceived skips JSON parsing; only "01" is decoded.
    ''' </summary>
    Private m_MachineType As String = "00"
    Private m_ClientId As String = ""
    Private m_IdUserName As String = ""
    Private m_IdPassword As String = ""
    Private m_Restart As Boolean = False
    Dim m_ConnectionString As String = ""
    ''' <summary>
    ''' Late-bound: the object must expose an EventLog member with WriteEntry. When it is Nothing,
    ''' every error is dropped without a trace.
    ''' </summary>
    Dim m_EventLog As Object

    Private m_Factory As New MqttFactory

    Private m_Client As MqttClient = Nothing

    Sub New(Optional ByRef EventLog As Object = Nothing)
        m_EventLog = EventLog
    End Sub
    ''' <summary>
    ''' Runs after each successful connect. Wait blocks until each topic is subscribed, so
    ''' subscriptions happen in list order. Subscribe logs its own errors, so one failing topic does
    ''' not stop the rest.
    ''' </summary>
    Private Sub ConnectionOpened(e As MqttClientConnectedEventArgs)
        For Each topic As String In Subscriptions
            Subscribe(topic).Wait()
        Next
    End Sub
    Private Sub ConnectionClosed(e As MqttClientDisconnectedEventArgs)

    End Sub
    ''' <summary>
    ''' Turns one broker message into one row: topic as NodeId, plus a date/time/value set parsed
    ''' from the payload for machine type "01".
    ''' </summary>
    Private Sub MessageReceived(e As MqttApplicationMessageReceivedEventArgs)
        Dim _Topic = ""
        Dim _Payload = ""
        Dim _MesDate As Integer = 0
        Dim _MesTime As Integer = 0
        Dim _MesValue As String = ""
        Dim _MesValueDate As Integer = 0
        Dim _MesValueTime As Integer = 0

        Try
            ' A missing topic or payload leaves the empty-string default in place.
            If e.ApplicationMessage.Topic IsNot Nothing Then
                _Topic = e.ApplicationMessage.Topic
            End If
            If e.ApplicationMessage.Payload IsNot Nothing Then
                _Payload = System.Text.Encoding.UTF8.GetString(e.ApplicationMessage.Payload)
            End If

            ' For any type other than "01", the row is inserted with MesValue empty and all dates
            ' and times 0. The raw payload itself is never stored.
            Select Case m_MachineType
                Case "01"
                    ' The payload must be a flat JSON object whose values convert to strings. A
                    ' missing "timestamp" or "value" key throws, and the message is logged instead
                    ' of inserted.
                    Dim jData As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(_Payload)
                    ' The message timestamp text is split into separate integer date and time
                    ' columns.
                    _MesDate = TextDateToGoData(jData("timestamp"))
                    _MesTime = TextDateToGoTimeLong(jData("timestamp"))
                    _MesValue = jData("value")
                    ' Only the start-time and end-time nodes carry a timestamp as their value, so
                    ' only they get MesValueDate/MesValueTime. ToUpper makes the node match
                    ' case-insensitive. All other nodes keep 0.
                    Select Case GetNodeName(_Topic).ToUpper
                        Case "WORKPCSSTARTTIME", "WORKPCSENDTIME"
                            _MesValueDate = TextDateToGoData(_MesValue)
                            _MesValueTime = TextDateToGoTimeLong(_MesValue)
                    End Select
            End Select

            ' A fresh connection is opened for every message and disposed by Using, even when the
            ' insert throws.
            Using _SqlConnection As New SqlConnection(m_ConnectionString)
                _SqlConnection.Open()
                Using _SqlCmd As New SqlCommand("sp_MacchineOpeMesData_Ins", _SqlConnection)
                    _SqlCmd.CommandType = CommandType.StoredProcedure
                    With _SqlCmd
                        ' Sizes are fixed here (4 for the machine code, 100 for the topic, 50 for
                        ' the value). Longer input strings are cut to these sizes by SqlParameter.
                        .Parameters.Add("JTab", SqlDbType.VarChar, 4)
                        .Parameters("JTab").Direction = ParameterDirection.Input
                        .Parameters("JTab").Value = m_MachineCode
                        .Parameters.Add("NodeId", SqlDbType.VarChar, 100)
                        .Parameters("NodeId").Direction = ParameterDirection.Input
                        .Parameters("NodeId").Value = _Topic
                        .Parameters.Add("MesDate", SqlDbType.Int)
                        .Parameters("MesDate").Direction = ParameterDirection.Input
                        .Parameters("MesDate").Value = _MesDate
                        .Parameters.Add("MesTime", SqlDbType.Int)
                        .Parameters("MesTime").Direction = ParameterDirection.Input
                        .Parameters("MesTime").Value = _MesTime
                        .Parameters.Add("MesValue", SqlDbType.VarChar, 50)
                        .Parameters("MesValue").Direction = ParameterDirection.Input
                        .Parameters("MesValue").Value = _MesValue
                        .Parameters.Add("MesValueDate", SqlDbType.Int)
                        .Parameters("MesValueDate").Direction = ParameterDirection.Input
                        .Parameters("MesValueDate").Value = _MesValueDate
                        .Parameters.Add("MesValueTime", SqlDbType.Int)
                        .Parameters("MesValueTime").Direction = ParameterDirection.Input
                        .Parameters("MesValueTime").Value = _MesValueTime
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

        Catch ex As Exception
            ' Any failure in decoding or inserting ends up here, so a bad message is lost but the
            ' handler keeps running for later messages.
            If m_EventLog IsNot Nothing Then
                m_EventLog.EventLog.WriteEntry("CaldaNex-Error - " & m_MachineName & " - Mqtt-MessageReceived Error: " & ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Each call builds a new client. The handlers are attached before ConnectAsync so that
    ''' ConnectionOpened fires for this connection. Credentials are sent only when a user name is
    ''' set; otherwise the password is ignored. A failed connect is only logged and the task still
    ''' completes normally.
    ''' </summary>
    Public Async Function Connect() As Task
        Try
            m_Client = m_Factory.CreateMqttClient

            m_Client.UseConnectedHandler(AddressOf ConnectionOpened)
            m_Client.UseDisconnectedHandler(AddressOf ConnectionClosed)
            m_Client.UseApplicationMessageReceivedHandler(AddressOf MessageReceived)

            Dim mqttBuilder As New MqttClientOptionsBuilder()
            mqttBuilder.WithClientId(m_ClientId)
            mqttBuilder.WithTcpServer(m_BrokerHost, m_BrokerPort)
            If m_IdUserName <> "" Then
                mqttBuilder.WithCredentials(m_IdUserName, m_IdPassword)
            End If

            Await m_Client.ConnectAsync(mqttBuilder.Build()).ConfigureAwait(False)
        Catch ex As Exception
            If m_EventLog IsNot Nothing Then
                m_EventLog.EventLog.WriteEntry("CaldaNex-Error - " & m_MachineName & " - Mqtt-Connect Error: " & ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Unsubscribes every listed topic, waiting on each in order, before disconnecting. If the
    ''' client is not connected, nothing happens.
    ''' </summary>
    Public Async Function Disconnect() As Task
        Try
            If m_Client.IsConnected Then
                For Each topic As String In Subscriptions
                    Unsubscribe(topic).Wait()
                Next
                Await m_Client.DisconnectAsync().ConfigureAwait(False)
            End If
        Catch ex As Exception
            If m_EventLog IsNot Nothing Then
                m_EventLog.EventLog.WriteEntry("CaldaNex-Error - " & m_MachineName & " - Mqtt-Disconnect Error: " & ex.Message)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Sends the string payload on the given topic. Errors, including a call before Connect, are
    ''' logged rather than thrown.
    ''' </summary>
    Public Async Function Publish(Topic As String, Payload As String) As Task
        Try
            Await m_Client.PublishAsync(Topic, Payload).ConfigureAwait(False)
        Catch ex As Exception
            If m_EventLog IsNot Nothing Then
                m_EventLog.EventLog.WriteEntry("CaldaNex-Error - " & m_MachineName & " - Mqtt-Publish Error: " & ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Does not add the topic to Subscriptions, so a topic subscribed this way is not restored
    ''' after a reconnect.
    ''' </summary>
    Public Async Function Subscribe(Topic As String) As Task
        Try
            Await m_Client.SubscribeAsync(Topic).ConfigureAwait(False)
        Catch ex As Exception
            If m_EventLog IsNot Nothing Then
                m_EventLog.EventLog.WriteEntry("CaldaNex-Error - " & m_MachineName & " - Mqtt-Subscribe Error: " & ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Does not remove the topic from Subscriptions, so it is subscribed again on the next connect.
    ''' </summary>
    Public Async Function Unsubscribe(Topic As String) As Task
        Try
            Await m_Client.UnsubscribeAsync(Topic).ConfigureAwait(False)
        Catch ex As Exception
            If m_EventLog IsNot Nothing Then
                m_EventLog.EventLog.WriteEntry("CaldaNex-Error - " & m_MachineName & " - Mqtt-Unsubscribe Error: " & ex.Message)
            End If
        End Try
    End Function

End Class
