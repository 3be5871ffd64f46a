' Stand-in for the OPC UA client library (none is served for .NET Framework 4.8 here): a plain
' replacement of only the Opc.Ua, Opc.Ua.Configuration and Opc.Ua.Client types and members that
' 010 CaldaNex calls. The configuration and certificate steps only check what they are given;
' the session speaks the plain line protocol of the machine stand-in machine.py beside this file
' (not OPC UA): HELLO with the optional user identity, SUBSCRIBE for each monitored node (the
' machine pushes NOTIFY lines with the value and its time), WRITE for Session.Write.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Namespace Opc.Ua
    Public Enum ApplicationType
        Server = 0
        Client = 1
        ClientAndServer = 2
        DiscoveryServer = 3
    End Enum

    Public Enum MessageSecurityMode
        Invalid = 0
        None = 1
        Sign = 2
        SignAndEncrypt = 3
    End Enum

    Public Enum UserTokenType
        Anonymous = 0
        UserName = 1
        Certificate = 2
        IssuedToken = 3
    End Enum

    Public Enum MonitoringMode
        Disabled = 0
        Sampling = 1
        Reporting = 2
    End Enum

    Public Enum DiagnosticsMasks As UInteger
        None = 0
        All = 1023
    End Enum

    Public NotInheritable Class Attributes
        Public Const Value As UInteger = 13
    End Class

    Public NotInheritable Class StatusCodes
        Public Const Good As UInteger = 0
        Public Const Bad As UInteger = &H80000000UI
        Public Const BadCertificateTimeInvalid As UInteger = &H80140000UI
        Public Const BadCertificateUntrusted As UInteger = &H801A0000UI
        Public Const BadUserAccessDenied As UInteger = &H801F0000UI
        Public Const BadNodeIdUnknown As UInteger = &H80340000UI
    End Class

    Public Structure StatusCode
        Public Sub New(Code As UInteger)
            Me.Code = Code
        End Sub
        Public ReadOnly Property Code As UInteger
        Public Shared Operator =(Left As StatusCode, Right As UInteger) As Boolean
            Return Left.Code = Right
        End Operator
        Public Shared Operator <>(Left As StatusCode, Right As UInteger) As Boolean
            Return Left.Code <> Right
        End Operator
        Public Overrides Function ToString() As String
            Return "0x" & Code.ToString("X8")
        End Function
    End Structure

    Public Class StatusCodeCollection
        Inherits List(Of StatusCode)
    End Class

    Public Class DiagnosticInfo
        Public Property AdditionalInfo As String
    End Class

    Public Class DiagnosticInfoCollection
        Inherits List(Of DiagnosticInfo)
    End Class

    Public Class ServiceResult
        Public Property StatusCode As StatusCode
    End Class

    Public Class CertificateValidator
    End Class

    Public Class CertificateValidationEventArgs
        Inherits EventArgs
        Public Property [Error] As ServiceResult
        Public Property Accept As Boolean
    End Class

    Public Class NodeId
        Public Sub New(Text As String)
            Identifier = Text
        End Sub
        Public ReadOnly Property Identifier As String
        Public Overrides Function ToString() As String
            Return Identifier
        End Function
        Public Shared Widening Operator CType(Text As String) As NodeId
            Return New NodeId(Text)
        End Operator
    End Class

    Public Class DataValue
        Public Property Value As Object
        Public Property StatusCode As StatusCode
        Public Property SourceTimestamp As DateTime
        Public Property ServerTimestamp As DateTime
    End Class

    Public Class WriteValue
        Public Property NodeId As NodeId
        Public Property AttributeId As UInteger
        Public Property Value As DataValue
    End Class

    Public Class WriteValueCollection
        Inherits List(Of WriteValue)
    End Class

    Public Class RequestHeader
        Public Property ReturnDiagnostics As UInteger
    End Class

    Public Class CertificateIdentifier
        Public Property StoreType As String
        Public Property StorePath As String
        Public Property SubjectName As String
    End Class

    Public Class CertificateStoreIdentifier
        Public Property StoreType As String
        Public Property StorePath As String
    End Class

    Public Class CertificateTrustList
        Inherits CertificateStoreIdentifier
    End Class

    ''' <summary>
    ''' No certificate is exchanged with the machine, so the stores, the trust lists,
    ''' AutoAcceptUntrustedCertificates and RejectSHA1SignedCertificates change nothing in this
    ''' stub; the library applies them when it validates certificates.
    ''' </summary>
    Public Class SecurityConfiguration
        Public Property ApplicationCertificate As CertificateIdentifier
        Public Property TrustedIssuerCertificates As CertificateTrustList
        Public Property TrustedPeerCertificates As CertificateTrustList
        Public Property RejectedCertificateStore As CertificateStoreIdentifier
        Public Property AutoAcceptUntrustedCertificates As Boolean
        Public Property SuppressNonceValidationErrors As Boolean
        Public Property RejectSHA1SignedCertificates As Boolean = True
        Public Property MinimumCertificateKeySize As UShort = 2048
    End Class

    Public Class TransportConfigurationCollection
    End Class

    Public Class TraceConfiguration
    End Class

    Public Class TransportQuotas
        Public Property OperationTimeout As Integer = 120000
    End Class

    Public Class ClientConfiguration
        Public Property DefaultSessionTimeout As Integer = 60000
    End Class

    Public Class ApplicationConfiguration
        Public Property ApplicationName As String
        Public Property ApplicationUri As String
        Public Property ApplicationType As ApplicationType
        Public Property SecurityConfiguration As SecurityConfiguration
        Public Property TransportConfigurations As TransportConfigurationCollection
        Public Property TransportQuotas As TransportQuotas
        Public Property ClientConfiguration As ClientConfiguration
        Public Property TraceConfiguration As TraceConfiguration

        ''' <summary>Checks that the settings a client needs are there.</summary>
        Public Function Validate(ApplicationType As ApplicationType) As Task
            If String.IsNullOrEmpty(ApplicationName) Then Throw New InvalidOperationException("ApplicationName must be specified.")
            If SecurityConfiguration Is Nothing OrElse SecurityConfiguration.ApplicationCertificate Is Nothing Then
                Throw New InvalidOperationException("SecurityConfiguration.ApplicationCertificate must be specified.")
            End If
            Me.ApplicationType = ApplicationType
            Return Task.CompletedTask
        End Function
    End Class

    Public NotInheritable Class Utils
        Public Shared Function Format(Text As String, ParamArray Args() As Object) As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, Text, Args)
        End Function
    End Class

    Public Class UserTokenPolicy
        Public Sub New(TokenType As UserTokenType)
            Me.TokenType = TokenType
        End Sub
        Public Property TokenType As UserTokenType
        Public Property PolicyId As String
        Public Property SecurityPolicyUri As String
    End Class

    Public Class EndpointDescription
        Public Property EndpointUrl As String
        Public Property SecurityMode As MessageSecurityMode
        Public Property SecurityPolicyUri As String
        Public Property SecurityLevel As Byte
        Public Property UserIdentityTokens As New List(Of UserTokenPolicy)
    End Class

    Public Class EndpointConfiguration
        Public Property OperationTimeout As Integer = 120000
        Public Shared Function Create(Configuration As ApplicationConfiguration) As EndpointConfiguration
            Dim Result As New EndpointConfiguration()
            If Configuration IsNot Nothing AndAlso Configuration.TransportQuotas IsNot Nothing Then Result.OperationTimeout = Configuration.TransportQuotas.OperationTimeout
            Return Result
        End Function
    End Class

    Public Class ConfiguredEndpoint
        Public Sub New(Collection As Object, Description As EndpointDescription, Configuration As EndpointConfiguration)
            Me.Description = Description
            Me.Configuration = Configuration
        End Sub
        Public ReadOnly Property Description As EndpointDescription
        Public ReadOnly Property Configuration As EndpointConfiguration
        Public ReadOnly Property EndpointUrl As Uri
            Get
                Return New Uri(Description.EndpointUrl)
            End Get
        End Property
    End Class

    Public Class UserIdentity
        Public Sub New(UserName As String, Password As String)
            Me.UserName = UserName
            Me.Password = Password
        End Sub
        Public ReadOnly Property UserName As String
        Public ReadOnly Property Password As String
    End Class
End Namespace

Namespace Opc.Ua.Configuration
    Public Class ApplicationInstance
        Public Property ApplicationName As String
        Public Property ApplicationType As ApplicationType
        Public Property ApplicationConfiguration As ApplicationConfiguration

        ''' <summary>The instance certificate is not used by the machine stand-in: this checks the
        ''' configuration and the requested key size only.</summary>
        Public Function CheckApplicationInstanceCertificate(Silent As Boolean, MinimumKeySize As UShort) As Task(Of Boolean)
            If ApplicationConfiguration Is Nothing Then Throw New InvalidOperationException("ApplicationConfiguration must be specified.")
            Return Task.FromResult(MinimumKeySize >= ApplicationConfiguration.SecurityConfiguration.MinimumCertificateKeySize)
        End Function
    End Class
End Namespace

Namespace Opc.Ua.Client
    Public NotInheritable Class CoreClientUtils
        ''' <summary>The machine stand-in has one endpoint, without security.</summary>
        Public Shared Function SelectEndpoint(DiscoveryUrl As String, UseSecurity As Boolean) As EndpointDescription
            Dim Result As New EndpointDescription With {.EndpointUrl = DiscoveryUrl, .SecurityMode = MessageSecurityMode.None,
                .SecurityPolicyUri = "http://opcfoundation.org/UA/SecurityPolicy#None"}
            Result.UserIdentityTokens.Add(New UserTokenPolicy(UserTokenType.Anonymous))
            Return Result
        End Function
    End Class

    Public Delegate Sub MonitoredItemNotificationEventHandler(MonitoredItem As MonitoredItem, e As MonitoredItemNotificationEventArgs)

    Public Class MonitoredItemNotificationEventArgs
        Inherits EventArgs
        Public Sub New(NotificationValue As Object)
            Me.NotificationValue = NotificationValue
        End Sub
        Public ReadOnly Property NotificationValue As Object
    End Class

    Public Class MonitoredItem
        Public Property AttributeId As UInteger
        Public Property MonitoringMode As MonitoringMode = MonitoringMode.Reporting
        Public Property DisplayName As String
        Public Property StartNodeId As NodeId
        Public Property SamplingInterval As Integer
        Public Property QueueSize As UInteger
        Public Property DiscardOldest As Boolean = True
        Public Event Notification As MonitoredItemNotificationEventHandler

        Private ReadOnly m_Values As New List(Of DataValue)

        Public Function DequeueValues() As IList(Of DataValue)
            SyncLock m_Values
                Dim Result As New List(Of DataValue)(m_Values)
                m_Values.Clear()
                Return Result
            End SyncLock
        End Function

        ''' <summary>Queues a value (at most QueueSize, at least one) and raises Notification.</summary>
        Friend Sub Notify(Value As DataValue)
            SyncLock m_Values
                m_Values.Add(Value)
                Do While m_Values.Count > Math.Max(1UI, QueueSize)
                    m_Values.RemoveAt(If(DiscardOldest, 0, m_Values.Count - 2))
                Loop
            End SyncLock
            ' The event argument carries the DataValue itself; in the library, NotificationValue
            ' is a MonitoredItemNotification that holds the DataValue in its Value property.
            RaiseEvent Notification(Me, New MonitoredItemNotificationEventArgs(Value))
        End Sub
    End Class

    Public Class Subscription
        Public Sub New()
        End Sub
        Public Sub New(Template As Subscription)
            If Template IsNot Nothing Then
                PublishingEnabled = Template.PublishingEnabled
                PublishingInterval = Template.PublishingInterval
            End If
        End Sub
        Public Property PublishingEnabled As Boolean
        Public Property PublishingInterval As Integer
        Public Property Session As Session
        Public ReadOnly Property MonitoredItems As New List(Of MonitoredItem)

        Public Sub AddItem(Item As MonitoredItem)
            SyncLock MonitoredItems
                MonitoredItems.Add(Item)
            End SyncLock
        End Sub

        ''' <summary>Asks the machine to report each node; a node the machine lacks is reported by
        ''' its status and left without values, as the server would.</summary>
        Public Sub Create()
            If Session Is Nothing Then Throw New InvalidOperationException("The subscription is not part of a session.")
            ' Only the node ids reach the machine, and SamplingInterval, PublishingInterval and
            ' AttributeId are never sent; the library creates the subscription and its items on
            ' the server with these settings.
            For Each Node As String In MonitoredItems.Select(Function(Item) Item.StartNodeId.ToString()).Distinct().ToList()
                Session.Call("SUBSCRIBE", Node)
            Next
        End Sub

        Friend Sub Dispatch(Node As String, Value As DataValue)
            If Not PublishingEnabled Then Return
            Dim Items As List(Of MonitoredItem)
            SyncLock MonitoredItems
                Items = MonitoredItems.Where(Function(Item) Item.MonitoringMode = MonitoringMode.Reporting AndAlso Item.StartNodeId.ToString() = Node).ToList()
            End SyncLock
            For Each Item As MonitoredItem In Items
                Item.Notify(Value)
            Next
        End Sub
    End Class

    Public Class Session
        Private m_Tcp As TcpClient
        Private m_Writer As StreamWriter
        Private m_Connected As Boolean
        Private m_Timeout As Integer
        Private ReadOnly m_Replies As New Concurrent.BlockingCollection(Of String())
        Private ReadOnly m_CallLock As New Object()
        Private ReadOnly m_Subscriptions As New List(Of Subscription)

        Public ReadOnly Property Connected As Boolean
            Get
                Return m_Connected
            End Get
        End Property

        Public ReadOnly Property DefaultSubscription As New Subscription()

        Public Shared Function Create(Configuration As ApplicationConfiguration, Endpoint As ConfiguredEndpoint, UpdateBeforeConnect As Boolean,
                                      SessionName As String, SessionTimeout As UInteger, Identity As UserIdentity,
                                      PreferredLocales As IList(Of String)) As Task(Of Session)
            ' Configuration, UpdateBeforeConnect, SessionName, SessionTimeout and PreferredLocales
            ' are ignored here; the library uses them to create and activate the session.
            Return Task.Run(Function() Open(Endpoint, Identity))
        End Function

        Private Shared Function Open(Endpoint As ConfiguredEndpoint, Identity As UserIdentity) As Session
            Dim Url As Uri = Endpoint.EndpointUrl
            Dim Result As New Session With {.m_Timeout = Endpoint.Configuration.OperationTimeout}
            Result.m_Tcp = New TcpClient()
            Result.m_Tcp.Connect(Url.Host, If(Url.Port > 0, Url.Port, 4840))
            Result.m_Writer = New StreamWriter(Result.m_Tcp.GetStream(), New Text.UTF8Encoding(False)) With {.AutoFlush = True, .NewLine = vbLf}
            Result.m_Connected = True
            Dim Reader As New Thread(AddressOf Result.ReadLoop) With {.IsBackground = True, .Name = "OPC UA " & Url.ToString()}
            Reader.Start()
            Dim Status As StatusCode = If(Identity Is Nothing, Result.Call("HELLO"), Result.Call("HELLO", Identity.UserName, Identity.Password))
            If Status <> StatusCodes.Good Then
                Result.Close()
                Throw New InvalidOperationException("The session was refused: " & Status.ToString())
            End If
            Return Result
        End Function

        Public Sub AddSubscription(Item As Subscription)
            Item.Session = Me
            SyncLock m_Subscriptions
                m_Subscriptions.Add(Item)
            End SyncLock
        End Sub

        Public Sub Write(RequestHeader As RequestHeader, NodesToWrite As WriteValueCollection, ByRef Results As StatusCodeCollection, ByRef DiagnosticInfos As DiagnosticInfoCollection)
            Results = New StatusCodeCollection()
            DiagnosticInfos = New DiagnosticInfoCollection()
            ' AttributeId and RequestHeader are not sent, DiagnosticInfos stays empty, and each
            ' value travels as invariant text, so the machine gets no type. The library writes the
            ' typed value to the given attribute.
            For Each Item As WriteValue In NodesToWrite
                Results.Add([Call]("WRITE", Item.NodeId.ToString(), Convert.ToString(Item.Value.Value, Globalization.CultureInfo.InvariantCulture)))
            Next
        End Sub

        Public Function Close() As StatusCode
            ' Closing only drops the TCP connection and always reports Good; the library first
            ' asks the server to close the session.
            m_Connected = False
            m_Tcp.Close()
            Return New StatusCode(StatusCodes.Good)
        End Function

        ''' <summary>Sends one request line and waits for the machine's STATUS answer.</summary>
        Friend Function [Call](ParamArray Fields() As String) As StatusCode
            SyncLock m_CallLock
                If Not m_Connected Then Throw New InvalidOperationException("The session is not connected.")
                m_Writer.WriteLine(String.Join(vbTab, Fields.Select(Function(Field) Uri.EscapeDataString(If(Field, "")))))
                Dim Reply As String() = Nothing
                If Not m_Replies.TryTake(Reply, m_Timeout) Then Throw New TimeoutException("No answer from the machine.")
                If Reply Is Nothing Then Throw New InvalidOperationException("The session was closed.")
                Return New StatusCode(UInteger.Parse(Reply(1)))
            End SyncLock
        End Function

        Private Sub ReadLoop()
            Try
                Dim Reader As New StreamReader(m_Tcp.GetStream(), Text.Encoding.UTF8)
                Do
                    Dim Line As String = Reader.ReadLine()
                    If Line Is Nothing Then Exit Do
                    Dim Fields As String() = Line.Split(ControlChars.Tab).Select(Function(Field) Uri.UnescapeDataString(Field)).ToArray()
                    If Fields(0) = "NOTIFY" Then
                        Dim Stamp As DateTime = DateTime.Parse(Fields(3), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal)
                        ' Every notified value is the text from the line, with status Good and
                        ' both timestamps the same. The library delivers the value in its OPC UA
                        ' data type, with the server's own status and timestamps.
                        Dim Value As New DataValue With {.Value = Fields(2), .StatusCode = New StatusCode(StatusCodes.Good),
                            .SourceTimestamp = Stamp, .ServerTimestamp = Stamp}
                        Dim Subscriptions As List(Of Subscription)
                        SyncLock m_Subscriptions
                            Subscriptions = New List(Of Subscription)(m_Subscriptions)
                        End SyncLock
                        For Each Item As Subscription In Subscriptions
                            Item.Dispatch(Fields(1), Value)
                        Next
                    Else
                        m_Replies.Add(Fields)
                    End If
                Loop
            Catch ex As Exception
            End Try
            m_Connected = False
            m_Replies.Add(Nothing)
        End Sub
    End Class
End Namespace
