' Stand-in for the MQTTnet 3 client library, which is not served for .NET Framework 4.8:
' a small working MQTT 3.1.1 client over plain TCP, with only the namespaces, types and members
' that 010 CaldaNex calls (connect with or without credentials, subscribe/unsubscribe at QoS 0,
' publish at QoS 0, receive, keep-alive, disconnect, and the connected/disconnected/message-received
' handlers).
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports MQTTnet.Client.Connecting
Imports MQTTnet.Client.Disconnecting
Imports MQTTnet.Client.Options
Imports MQTTnet.Client.Publishing
Imports MQTTnet.Client.Subscribing
Imports MQTTnet.Client.Unsubscribing

Namespace MQTTnet
    Public Class MqttFactory
        Public Function CreateMqttClient() As Client.MqttClient
            Return New Client.MqttClient()
        End Function
    End Class

    Public Class MqttApplicationMessage
        Public Property Topic As String
        Public Property Payload As Byte()
    End Class

    Public Class MqttApplicationMessageReceivedEventArgs
        Public Sub New(ApplicationMessage As MqttApplicationMessage)
            Me.ApplicationMessage = ApplicationMessage
        End Sub
        Public ReadOnly Property ApplicationMessage As MqttApplicationMessage
    End Class
End Namespace

Namespace MQTTnet.Client.Options
    Public Class MqttClientOptions
        Public Property ClientId As String = ""
        Public Property Server As String = ""
        Public Property Port As Integer = 1883
        Public Property UserName As String
        Public Property Password As String
        Public Property KeepAlivePeriod As TimeSpan = TimeSpan.FromSeconds(15)
        Public Property CommunicationTimeout As TimeSpan = TimeSpan.FromSeconds(10)
    End Class

    Public Class MqttClientOptionsBuilder
        Private ReadOnly m_Options As New MqttClientOptions()

        Public Function WithClientId(Value As String) As MqttClientOptionsBuilder
            m_Options.ClientId = If(Value, "")
            Return Me
        End Function

        Public Function WithTcpServer(Server As String, Optional Port As Integer = 1883) As MqttClientOptionsBuilder
            m_Options.Server = Server
            m_Options.Port = Port
            Return Me
        End Function

        Public Function WithCredentials(UserName As String, Optional Password As String = Nothing) As MqttClientOptionsBuilder
            m_Options.UserName = UserName
            m_Options.Password = Password
            Return Me
        End Function

        Public Function Build() As MqttClientOptions
            Return m_Options
        End Function
    End Class
End Namespace

Namespace MQTTnet.Client.Connecting
    Public Class MqttClientConnectedEventArgs
    End Class
End Namespace

Namespace MQTTnet.Client.Disconnecting
    Public Class MqttClientDisconnectedEventArgs
        Public Sub New(Exception As Exception)
            Me.Exception = Exception
        End Sub
        ''' <summary>Why the connection ended; Nothing after DisconnectAsync.</summary>
        Public ReadOnly Property Exception As Exception
    End Class
End Namespace

Namespace MQTTnet.Client.Subscribing
    Public Class MqttClientSubscribeResult
        ''' <summary>The SUBACK return code of each topic: the granted QoS, or 128 for a failure.</summary>
        Public Property ReturnCodes As New List(Of Byte)
    End Class
End Namespace

Namespace MQTTnet.Client.Unsubscribing
    Public Class MqttClientUnsubscribeResult
        Public Property PacketIdentifier As Integer
    End Class
End Namespace

Namespace MQTTnet.Client.Publishing
    Public Class MqttClientPublishResult
    End Class
End Namespace

Namespace MQTTnet.Client
    Public Class MqttClient
        Private Const CONNECT As Byte = &H10, CONNACK As Byte = 2, PUBLISH As Byte = 3, PUBACK As Byte = &H40,
            SUBSCRIBE As Byte = &H82, SUBACK As Byte = 9, UNSUBSCRIBE As Byte = &HA2, UNSUBACK As Byte = 11,
            PINGREQ As Byte = &HC0, DISCONNECT As Byte = &HE0

        Private m_Options As MqttClientOptions
        Private m_Tcp As TcpClient
        Private m_Stream As NetworkStream
        Private ReadOnly m_WriteLock As New Object()
        Private m_Connected As Integer
        Private m_PacketId As Integer
        Private ReadOnly m_Pending As New Concurrent.ConcurrentDictionary(Of Integer, TaskCompletionSource(Of Byte()))
        Private m_KeepAlive As Timer
        Private m_ConnectedHandler As Action(Of MqttClientConnectedEventArgs)
        Private m_DisconnectedHandler As Action(Of MqttClientDisconnectedEventArgs)
        Private m_ReceivedHandler As Action(Of MqttApplicationMessageReceivedEventArgs)

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return m_Connected = 1
            End Get
        End Property

        Public Function UseConnectedHandler(Handler As Action(Of MqttClientConnectedEventArgs)) As MqttClient
            m_ConnectedHandler = Handler
            Return Me
        End Function

        Public Function UseDisconnectedHandler(Handler As Action(Of MqttClientDisconnectedEventArgs)) As MqttClient
            m_DisconnectedHandler = Handler
            Return Me
        End Function

        Public Function UseApplicationMessageReceivedHandler(Handler As Action(Of MqttApplicationMessageReceivedEventArgs)) As MqttClient
            m_ReceivedHandler = Handler
            Return Me
        End Function

        ''' <summary>Opens the TCP connection, sends CONNECT (clean session) and waits for CONNACK;
        ''' the connected handler runs before the returned task ends.</summary>
        Public Async Function ConnectAsync(Options As MqttClientOptions) As Task
            If IsConnected Then Throw New InvalidOperationException("The client is already connected.")
            m_Options = Options
            Dim Tcp As New TcpClient()
            Dim Opening As Task = Tcp.ConnectAsync(Options.Server, Options.Port)
            ' A connect that times out ends in a TimeoutException here, and a refused CONNACK
            ' further down ends in an InvalidOperationException; MQTTnet raises its own
            ' MqttCommunicationTimedOutException and MqttConnectingFailedException for these
            ' cases.
            If Await Task.WhenAny(Opening, Task.Delay(Options.CommunicationTimeout)).ConfigureAwait(False) IsNot Opening Then
                Tcp.Close()
                Throw New TimeoutException("Connecting with MQTT server " & Options.Server & ":" & Options.Port & " timed out.")
            End If
            Await Opening.ConfigureAwait(False)
            m_Tcp = Tcp
            m_Stream = Tcp.GetStream()
            Dim Body As New List(Of Byte)
            Body.AddRange(EncodeString("MQTT"))
            Body.Add(4)                                         ' protocol level 3.1.1
            Body.Add(CByte(2 Or If(Options.UserName IsNot Nothing, &H80, 0) Or If(Options.Password IsNot Nothing, &H40, 0)))   ' clean session, user name, password
            Dim KeepAlive As Integer = CInt(Options.KeepAlivePeriod.TotalSeconds)
            Body.Add(CByte(KeepAlive >> 8)) : Body.Add(CByte(KeepAlive And &HFF))
            Body.AddRange(EncodeString(Options.ClientId))
            If Options.UserName IsNot Nothing Then Body.AddRange(EncodeString(Options.UserName))
            If Options.Password IsNot Nothing Then Body.AddRange(EncodeString(Options.Password))
            Send(CONNECT, Body)
            m_Stream.ReadTimeout = CInt(Options.CommunicationTimeout.TotalMilliseconds)
            Dim Header As Byte, Answer As Byte() = Nothing
            Try
                Header = ReadPacket(Answer)
            Catch ex As Exception
                Tcp.Close()
                Throw
            End Try
            If (Header >> 4) <> CONNACK OrElse Answer.Length < 2 OrElse Answer(1) <> 0 Then
                Tcp.Close()
                Throw New InvalidOperationException("Connecting with MQTT server " & Options.Server & ":" & Options.Port & " failed (CONNACK " & If(Answer IsNot Nothing AndAlso Answer.Length > 1, Answer(1).ToString(), "missing") & ").")
            End If
            m_Stream.ReadTimeout = Timeout.Infinite
            m_Connected = 1
            Dim Reader As New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "MQTT " & Options.ClientId}
            Reader.Start()
            If KeepAlive > 0 Then
                ' This timer sends PINGREQ every keep-alive period, whatever other packets have
                ' gone out, and ReadLoop drops the PINGRESP unread; MQTTnet pings only after a
                ' quiet period and waits for the PINGRESP.
                m_KeepAlive = New Timer(AddressOf SendPing, Nothing, KeepAlive * 1000, KeepAlive * 1000)
            End If
            If m_ConnectedHandler IsNot Nothing Then m_ConnectedHandler(New MqttClientConnectedEventArgs())
        End Function

        Public Function DisconnectAsync() As Task
            If IsConnected Then
                Try
                    Send(DISCONNECT, New List(Of Byte))
                Catch ex As Exception
                End Try
                Closed(Nothing)
            End If
            Return Task.CompletedTask
        End Function

        Public Function PublishAsync(Topic As String, Payload As String) As Task(Of MqttClientPublishResult)
            CheckConnected()
            Dim Body As New List(Of Byte)(EncodeString(Topic))
            Body.AddRange(Encoding.UTF8.GetBytes(If(Payload, "")))
            Send(CByte(PUBLISH << 4), Body)                    ' QoS 0, no retain
            Return Task.FromResult(New MqttClientPublishResult())
        End Function

        Public Async Function SubscribeAsync(Topic As String) As Task(Of MqttClientSubscribeResult)
            Dim Answer As Byte() = Await Request(SUBSCRIBE, Topic, True).ConfigureAwait(False)
            Dim Result As New MqttClientSubscribeResult()
            For n As Integer = 2 To Answer.Length - 1
                Result.ReturnCodes.Add(Answer(n))
            Next
            Return Result
        End Function

        Public Async Function UnsubscribeAsync(Topic As String) As Task(Of MqttClientUnsubscribeResult)
            Dim Answer As Byte() = Await Request(UNSUBSCRIBE, Topic, False).ConfigureAwait(False)
            Return New MqttClientUnsubscribeResult With {.PacketIdentifier = (CInt(Answer(0)) << 8) Or Answer(1)}
        End Function

        ''' <summary>Sends SUBSCRIBE/UNSUBSCRIBE for one topic and waits for the acknowledgement
        ''' with the same packet identifier.</summary>
        Private Async Function Request(PacketType As Byte, Topic As String, WithQoS As Boolean) As Task(Of Byte())
            CheckConnected()
            Dim Id As Integer = (Interlocked.Increment(m_PacketId) Mod 65535) + 1
            Dim Waiting As New TaskCompletionSource(Of Byte())(TaskCreationOptions.RunContinuationsAsynchronously)
            m_Pending(Id) = Waiting
            Dim Body As New List(Of Byte) From {CByte(Id >> 8), CByte(Id And &HFF)}
            Body.AddRange(EncodeString(Topic))
            If WithQoS Then Body.Add(0)
            Send(PacketType, Body)
            If Await Task.WhenAny(Waiting.Task, Task.Delay(m_Options.CommunicationTimeout)).ConfigureAwait(False) IsNot Waiting.Task Then
                m_Pending.TryRemove(Id, Nothing)
                Throw New TimeoutException("No answer from the MQTT server for " & Topic & ".")
            End If
            Return Await Waiting.Task.ConfigureAwait(False)
        End Function

        Private Sub ReadLoop()
            Dim Failure As Exception = Nothing
            Try
                Do
                    Dim Body As Byte() = Nothing
                    Dim Header As Byte = ReadPacket(Body)
                    Select Case Header >> 4
                        Case PUBLISH
                            Dim QoS As Integer = (Header >> 1) And 3
                            Dim TopicLength As Integer = (CInt(Body(0)) << 8) Or Body(1)
                            Dim Position As Integer = 2 + TopicLength
                            If QoS > 0 Then
                                Send(PUBACK, New List(Of Byte) From {Body(Position), Body(Position + 1)})
                                Position += 2
                            End If
                            Dim Message As New MqttApplicationMessage With {
                                .Topic = Encoding.UTF8.GetString(Body, 2, TopicLength),
                                .Payload = Body.Skip(Position).ToArray()}
                            If m_ReceivedHandler IsNot Nothing Then m_ReceivedHandler(New MqttApplicationMessageReceivedEventArgs(Message))
                        Case SUBACK, UNSUBACK
                            Dim Waiting As TaskCompletionSource(Of Byte()) = Nothing
                            If m_Pending.TryRemove((CInt(Body(0)) << 8) Or Body(1), Waiting) Then Waiting.TrySetResult(Body)
                    End Select
                Loop
            Catch ex As Exception
                Failure = ex
            End Try
            Closed(Failure)
        End Sub

        ''' <summary>Ends the connection once: stops the keep-alive, fails pending requests and runs
        ''' the disconnected handler.</summary>
        Private Sub Closed(Failure As Exception)
            If Interlocked.Exchange(m_Connected, 0) = 0 Then Return
            If m_KeepAlive IsNot Nothing Then m_KeepAlive.Dispose()
            m_Tcp.Close()
            For Each Id As Integer In m_Pending.Keys
                Dim Waiting As TaskCompletionSource(Of Byte()) = Nothing
                If m_Pending.TryRemove(Id, Waiting) Then Waiting.TrySetException(New InvalidOperationException("The connection to the MQTT server was closed."))
            Next
            If m_DisconnectedHandler IsNot Nothing Then m_DisconnectedHandler(New MqttClientDisconnectedEventArgs(Failure))
        End Sub

        Private Sub SendPing(State As Object)
            Try
                Send(PINGREQ, New List(Of Byte))
            Catch ex As Exception
                Closed(ex)
            End Try
        End Sub

        Private Sub CheckConnected()
            ' A call while disconnected throws InvalidOperationException in this stub; MQTTnet
            ' throws its MqttCommunicationException instead.
            If Not IsConnected Then Throw New InvalidOperationException("The client is not connected.")
        End Sub

        Private Sub Send(FirstByte As Byte, Body As List(Of Byte))
            Dim Packet As New List(Of Byte) From {FirstByte}
            Dim Length As Integer = Body.Count
            Do
                Dim Digit As Integer = Length Mod 128
                Length \= 128
                Packet.Add(CByte(If(Length > 0, Digit Or 128, Digit)))
            Loop While Length > 0
            Packet.AddRange(Body)
            SyncLock m_WriteLock
                m_Stream.Write(Packet.ToArray(), 0, Packet.Count)
            End SyncLock
        End Sub

        ''' <summary>Reads one packet: returns its first byte and fills Body with the rest.</summary>
        Private Function ReadPacket(ByRef Body As Byte()) As Byte
            Dim Header As Byte = ReadBytes(1)(0)
            Dim Length As Integer = 0, Multiplier As Integer = 1, Digit As Byte
            Do
                Digit = ReadBytes(1)(0)
                Length += (Digit And 127) * Multiplier
                Multiplier *= 128
            Loop While (Digit And 128) <> 0
            Body = ReadBytes(Length)
            Return Header
        End Function

        Private Function ReadBytes(Count As Integer) As Byte()
            Dim Buffer(Count - 1) As Byte
            Dim Done As Integer = 0
            Do While Done < Count
                Dim Got As Integer = m_Stream.Read(Buffer, Done, Count - Done)
                If Got = 0 Then Throw New IO.EndOfStreamException("The MQTT server closed the connection.")
                Done += Got
            Loop
            Return Buffer
        End Function

        Private Shared Function EncodeString(Value As String) As Byte()
            Dim Text As Byte() = Encoding.UTF8.GetBytes(Value)
            Dim Result(Text.Length + 1) As Byte
            Result(0) = CByte(Text.Length >> 8)
            Result(1) = CByte(Text.Length And &HFF)
            Text.CopyTo(Result, 2)
            Return Result
        End Function
    End Class
End Namespace
