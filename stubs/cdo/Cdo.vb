' Stand-in for the COM classes CDO.Message and CDO.Configuration, which are not to be had here.
' CreateObject finds them through their ProgId in the program's folder. Only the members the
' callers use: Configuration.Fields (Item, Update), Message (Configuration, From, To, CC, Bcc,
' Subject, TextBody, HtmlBody, AddAttachment, Send). Send really sends over SMTP with MailKit,
' with implicit TLS when smtpusessl is set; the server certificate is checked against the
' machine's trust store, as CDO does.
Imports System.Runtime.InteropServices
Imports MailKit.Security
Imports MimeKit

Namespace CDO

    <ProgId("CDO.Configuration")>
    Public Class Configuration
        Public ReadOnly Property Fields As New Fields
    End Class

    ''' <summary>Configuration values by their schema name; a value set counts once Update is called.</summary>
    Public Class Fields
        Private ReadOnly m_Pending As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(Name As String) As Object
            Get
                Dim Value As Object = Nothing
                If m_Pending.TryGetValue(Name, Value) Then Return Value
                m_Values.TryGetValue(Name, Value)
                Return Value
            End Get
            Set(Value As Object)
                m_Pending(Name) = Value
            End Set
        End Property

        Public Sub Update()
            For Each Pair In m_Pending
                m_Values(Pair.Key) = Pair.Value
            Next
            m_Pending.Clear()
        End Sub

        Friend Function Value(Name As String) As Object
            Dim Result As Object = Nothing
            m_Values.TryGetValue("http://schemas.microsoft.com/cdo/configuration/" & Name, Result)
            Return Result
        End Function
    End Class

    <ProgId("CDO.Message")>
    Public Class Message
        Public Property Configuration As Configuration = New Configuration
        Public Property From As String = ""
        ' Taken as Object, as COM takes any value here (callers hand on an Object holding the list).
        Public Property [To] As Object = ""
        Public Property CC As Object = ""
        Public Property Bcc As Object = ""
        Public Property Subject As String = ""
        Public Property TextBody As String = ""
        Public Property HtmlBody As String = ""
        Private ReadOnly m_Attachments As New List(Of String)

        Public Sub AddAttachment(FileName As String)
            m_Attachments.Add(FileName)
        End Sub

        Public Sub Send()
            Dim Mail As New MimeMessage()
            Mail.From.AddRange(Addresses(From))
            Mail.To.AddRange(Addresses([To]))
            Mail.Cc.AddRange(Addresses(CC))
            Mail.Bcc.AddRange(Addresses(Bcc))
            Mail.Subject = Subject
            Dim Body As New BodyBuilder()
            If TextBody <> "" Then Body.TextBody = TextBody
            If HtmlBody <> "" Then Body.HtmlBody = HtmlBody
            For Each FileName As String In m_Attachments
                Body.Attachments.Add(FileName)
            Next
            Mail.Body = Body.ToMessageBody()

            Dim Fields As Fields = Configuration.Fields
            Using Client As New MailKit.Net.Smtp.SmtpClient()
                Client.Connect(CStr(Fields.Value("smtpserver")), CInt(If(Fields.Value("smtpserverport"), 25)),
                               If(CBool(If(Fields.Value("smtpusessl"), False)), SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
                ' smtpauthenticate 1 is basic authentication with the user name and password.
                If CInt(If(Fields.Value("smtpauthenticate"), 0)) = 1 Then
                    Client.Authenticate(CStr(Fields.Value("sendusername")), CStr(If(Fields.Value("sendpassword"), "")))
                End If
                Client.Send(Mail)
                Client.Disconnect(True)
            End Using
        End Sub

        Private Shared Function Addresses(List As Object) As InternetAddressList
            If String.IsNullOrEmpty(CStr(List)) Then Return New InternetAddressList()
            Return InternetAddressList.Parse(CStr(List).Replace(";"c, ","c))
        End Function
    End Class

End Namespace
