Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Mail

Namespace Global.GoPlusService

    ''' <summary>
    ''' Helpers shared by the e-invoicing class (011) and the service (012, which imports it as
    ''' GoPlusService.GoPlusServiceModule): mail through the SMTP profiles the ERP keeps, the
    ''' integer date forms (yyyyMMdd, HHmmss) and file checks.
    ''' </summary>
    Public Module GoPlusServiceModule

        Public Enum eLogLevel As Short
            Nessuno = 0
            Errori = 1
            Tutto = 2
        End Enum

        ''' <summary>
        ''' Codes come back as Short. MailSendExt and MailSendMessage run their checks in this
        ''' order: SmtpUser (1), server (2), sender (3), recipient (4). Any exception, whether from
        ''' the database reads, from address parsing or from the SMTP send, becomes ErroreInvio (5),
        ''' so a caller cannot tell those causes apart.
        ''' </summary>
        Public Enum eErrorMail As Short
            Successo = 0
            SmtpUserMancante = 1
            SmtpServerMancante = 2
            MailFromMancante = 3
            MailToMancante = 4
            ErroreInvio = 5
        End Enum

        ''' <summary>Sends a mail with the SMTP profile SmtpUser; see MailSendExt. TpDoc and DocId name the document it goes with, if any.</summary>
        Public Function MailSend(ByRef Azienda As GoAzienda, ByVal SmtpUser As String, ByVal MailFrom As String, ByVal MailTo As String, ByVal MailCc As String, ByVal MailCcn As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments As String, ByVal TpDoc As String, ByVal DocId As Integer) As Short
            ' Forwards with an empty reply-to and LogLevel Nessuno, and returns MailSendExt's
            ' eErrorMail code unchanged.
            Return MailSendExt(Azienda, SmtpUser, MailFrom, MailTo, MailCc, MailCcn, Subject, Body, Attachments, "", eLogLevel.Nessuno)
        End Function

        ''' <summary>
        ''' Sends an HTML mail with the SMTP profile SmtpUser (sp_SmtpUsers_Key in the Plus
        ''' database); an empty SmtpUser takes the company's MailSmtpUser (sp_ParamGen_Key). A
        ''' non-empty MailFrom replaces the profile's sender. Attachments and addresses are lists
        ''' separated by ";". Returns an eErrorMail code, 0 when sent.
        ''' </summary>
        Public Function MailSendExt(ByRef Azienda As GoAzienda, ByVal SmtpUser As String, ByVal MailFrom As String, ByVal MailTo As String, ByVal MailCc As String, ByVal MailCcn As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments As String, ByVal MailReplyTo As String, ByVal LogLevel As eLogLevel) As Short
            ' The locals start empty or zero. When sp_SmtpUsers_Key returns no row, MailServer
            ' stays "" and the check after the Try returns SmtpServerMancante instead of failing
            ' on a missing value.
            Dim MailServer As String = "", MailUser As String = "", MailPassword As String = "", ProfileFrom As String = ""
            Dim MailPort As Short = 0, MailSsl As Boolean = False, MailImpSsl As Boolean = False, MailProtocol As String = ""
            Try
                ' The fallback reads the first row of sp_ParamGen_Key from the company database.
                ' If there is no row, or the column is blank after Trim, SmtpUser stays empty and
                ' the next line returns code 1.
                If String.IsNullOrEmpty(SmtpUser) Then
                    Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                        cn.Open()
                        Using cmd As New SqlCommand("sp_ParamGen_Key", cn)
                            cmd.CommandType = CommandType.StoredProcedure
                            Using dr As SqlDataReader = cmd.ExecuteReader()
                                If dr.Read Then SmtpUser = dr("MailSmtpUser").ToString.Trim
                            End Using
                        End Using
                    End Using
                End If
                If String.IsNullOrEmpty(SmtpUser) Then Return eErrorMail.SmtpUserMancante

                ' The profile is read from the Plus database. Its connection string is
                ' Azienda.ConnectionString with "Database=Plus;" appended, so that string must end
                ' with ";" for the keywords to stay separate.
                Using cn As New SqlConnection(Azienda.ConnectionString & "Database=Plus;")
                    cn.Open()
                    Using cmd As New SqlCommand("sp_SmtpUsers_Key", cn)
                        cmd.CommandType = CommandType.StoredProcedure
                        ' The parameter size is 3, so a longer SmtpUser is cut to its first three
                        ' characters when sent. For example, "ABCD" is looked up as "ABC".
                        cmd.Parameters.Add("SmtpUser", SqlDbType.VarChar, 3).Value = SmtpUser
                        Using dr As SqlDataReader = cmd.ExecuteReader()
                            If dr.Read Then
                                MailServer = dr("MailServer").ToString.Trim
                                ProfileFrom = dr("MailFrom").ToString.Trim
                                MailUser = dr("MailUser").ToString.Trim
                                MailPassword = dr("MailPassword").ToString.Trim
                                ' CShort and CBool throw on a DBNull column. The Catch below turns
                                ' that into ErroreInvio rather than SmtpServerMancante.
                                MailPort = CShort(dr("MailPort"))
                                MailSsl = CBool(dr("MailSsl"))
                                MailImpSsl = CBool(dr("MailImpSsl"))
                                MailProtocol = dr("MailProtocol").ToString.Trim
                            End If
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Return eErrorMail.ErroreInvio
            End Try
            If String.IsNullOrEmpty(MailServer) Then Return eErrorMail.SmtpServerMancante
            If Not String.IsNullOrEmpty(MailFrom) Then ProfileFrom = MailFrom
            If String.IsNullOrEmpty(ProfileFrom) Then Return eErrorMail.MailFromMancante
            ' The recipient is checked only inside MailSendMessage, so a missing MailTo is
            ' reported after both database reads have run.
            Return MailSendMessage(Azienda, MailServer, MailUser, MailPassword, MailPort, MailSsl, MailImpSsl, MailProtocol, ProfileFrom, MailTo, MailCc, MailCcn, Subject, Body, Attachments, MailReplyTo, LogLevel)
        End Function

        ''' <summary>
        ''' Sends an HTML mail through the given server. Port 0 keeps 25. MailProtocol "1".."4"
        ''' picks SSL3, TLS, TLS 1.1, TLS 1.2 as the ERP's mail settings do. Returns an eErrorMail
        ''' code.
        ''' </summary>
        Public Function MailSendMessage(ByRef Azienda As GoAzienda, ByVal MailServer As String, ByVal MailUser As String, ByVal MailPassword As String, ByVal MailPort As Integer, ByVal MailSsl As Boolean, ByVal MailImpSsl As Boolean, ByVal MailProtocol As String, ByVal MailFrom As String, ByVal MailTo As String, ByVal MailCc As String, ByVal MailCcn As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments As String, ByVal MailReplyTo As String, ByVal LogLevel As eLogLevel) As Short
            ' The checks are repeated here because this public function can also be called
            ' directly with server settings, bypassing MailSendExt.
            If String.IsNullOrEmpty(MailServer) Then Return eErrorMail.SmtpServerMancante
            If String.IsNullOrEmpty(MailFrom) Then Return eErrorMail.MailFromMancante
            If String.IsNullOrEmpty(MailTo) Then Return eErrorMail.MailToMancante
            Try
                Using Msg As New MailMessage()
                    ' MailAddress throws FormatException on a malformed address. This applies to
                    ' the sender here and to every entry added by AddAddresses, and the outer
                    ' Catch maps it to ErroreInvio.
                    Msg.From = New MailAddress(MailFrom)
                    AddAddresses(Msg.To, MailTo)
                    AddAddresses(Msg.CC, MailCc)
                    AddAddresses(Msg.Bcc, MailCcn)
                    AddAddresses(Msg.ReplyToList, MailReplyTo)
                    Msg.Subject = Subject
                    Msg.Body = Body
                    Msg.IsBodyHtml = True
                    ' UTF-8 (sent as base64) keeps accented text and long HTML lines intact.
                    Msg.BodyEncoding = System.Text.Encoding.UTF8
                    Msg.SubjectEncoding = System.Text.Encoding.UTF8
                    If Not String.IsNullOrEmpty(Attachments) Then
                        ' Blank entries are skipped, so "a.pdf;;b.pdf;" attaches two files. A
                        ' missing file makes Attachment throw, which gives code 5. Disposing Msg
                        ' at the end of its Using also disposes its attachments and releases the
                        ' files.
                        For Each FileName As String In Attachments.Split(";"c)
                            If FileName.Trim <> "" Then Msg.Attachments.Add(New Attachment(FileName.Trim))
                        Next
                    End If
                    Using Client As New SmtpClient(MailServer)
                        If MailPort <> 0 Then Client.Port = MailPort
                        ' Either flag turns on SmtpClient.EnableSsl; the two are not told apart
                        ' here.
                        Client.EnableSsl = MailSsl Or MailImpSsl
                        ' ServicePointManager.SecurityProtocol is process-wide. The choice
                        ' therefore stays in force for every later connection in the same process,
                        ' including mails sent with other profiles. Any value other than "1" to
                        ' "4", such as "", leaves the current setting as it is.
                        Select Case MailProtocol
                            Case "1"
                                ServicePointManager.SecurityProtocol = SecurityProtocolType.Ssl3
                            Case "2"
                                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls
                            Case "3"
                                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11
                            Case "4"
                                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                        End Select
                        ' Credentials are set only when the profile has a user; the password may
                        ' be empty. Without a user the client keeps its default credential
                        ' settings.
                        If MailUser <> "" Then
                            Client.UseDefaultCredentials = False
                            Client.Credentials = New NetworkCredential(MailUser, MailPassword)
                        End If
                        ' Send is synchronous and waits for the server's reply. An SmtpException
                        ' lands in the Catch as code 5.
                        Client.Send(Msg)
                    End Using
                End Using
                Return eErrorMail.Successo
            Catch ex As Exception
                Return eErrorMail.ErroreInvio
            End Try
        End Function

        Private Sub AddAddresses(ByVal List As MailAddressCollection, ByVal Addresses As String)
            If String.IsNullOrEmpty(Addresses) Then Exit Sub
            For Each Address As String In Addresses.Split(";"c)
                If Address.Trim <> "" Then List.Add(Address.Trim)
            Next
        End Sub

        ''' <summary>True when the file exists and another process holds it open.</summary>
        Public Function FileInUse(ByVal FileName As String) As Boolean
            ' A missing file counts as not in use.
            If Not File.Exists(FileName) Then Return False
            Try
                ' Opening with FileShare.None fails with IOException while any other handle is
                ' open, and the stream is closed at once when it succeeds. Other exceptions, such
                ' as UnauthorizedAccessException for a read-only file, are not caught and reach
                ' the caller.
                Using Stream As New FileStream(FileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
                Return False
            Catch ex As IOException
                Return True
            End Try
        End Function

        ''' <summary>Date as the integer yyyyMMdd.</summary>
        Public Function DateToGoData(ByVal Value As Date) As Integer
            ' 7 March 2019 gives 2019*10000 + 3*100 + 7 = 20190307, which sorts in date order as a
            ' plain integer.
            Return Value.Year * 10000 + Value.Month * 100 + Value.Day
        End Function

        ''' <summary>Time as the integer HHmmss.</summary>
        Public Function DateToGoTimeLong(ByVal Value As Date) As Integer
            ' 14:05:09 gives 14*10000 + 5*100 + 9 = 140509; milliseconds are dropped.
            Return Value.Hour * 10000 + Value.Minute * 100 + Value.Second
        End Function

        Public Function GoDataToAnno(ByVal GoData As Integer) As Integer
            ' Integer division drops month and day: 20190307 \ 10000 = 2019.
            Return GoData \ 10000
        End Function

        Public Function GoDataToMese(ByVal GoData As Integer) As Integer
            ' 20190307 \ 100 = 201903, and Mod 100 leaves the month, 3.
            Return (GoData \ 100) Mod 100
        End Function

        Public Function GoDataToGiorno(ByVal GoData As Integer) As Integer
            ' 20190307 Mod 100 leaves the day, 7.
            Return GoData Mod 100
        End Function

        ''' <summary>yyyyMMdd as ISO 8601 text, e.g. 20190307 gives "2019-03-07".</summary>
        Public Function GoDataToIso8601(ByVal GoData As Integer) As String
            ' D4 and D2 pad with zeros. The parts are not range-checked, so 0 gives "0000-00-00".
            Return GoDataToAnno(GoData).ToString("D4") & "-" & GoDataToMese(GoData).ToString("D2") & "-" & GoDataToGiorno(GoData).ToString("D2")
        End Function

        ''' <summary>yyyyMMdd as Italian text, e.g. 20190307 gives "07/03/2019".</summary>
        Public Function GoDataToText(ByVal GoData As Integer) As String
            Return GoDataToGiorno(GoData).ToString("D2") & "/" & GoDataToMese(GoData).ToString("D2") & "/" & GoDataToAnno(GoData).ToString("D4")
        End Function

        ''' <summary>Copies the named columns of the reader's current row into the row.</summary>
        Public Sub TableSetRow(ByVal Row As DataRow, ByVal Reader As SqlDataReader, ByVal ParamArray Columns() As String)
            ' Each name must exist both in the reader and in the row's table. A missing name
            ' throws IndexOutOfRangeException from the reader or ArgumentException from the
            ' DataRow. DBNull values are copied as they are.
            For Each Column As String In Columns
                Row(Column) = Reader(Column)
            Next
        End Sub

        ''' <summary>Identifies this host (12 characters) in the work rows the procedures keep per host.</summary>
        Public Function GetHostId(ByRef Azienda As GoAzienda) As String
            ' The name is uppercased before it is cut, so "workstation-accounting" gives
            ' "WORKSTATION-". Names of 12 characters or fewer pass through whole.
            Dim HostId As String = Environment.MachineName.ToUpper()
            Return If(HostId.Length > 12, HostId.Substring(0, 12), HostId)
        End Function

        ''' <summary>The company's program customisation (TpPersPrg of sp_ParamGen_Key), "" when none.</summary>
        Public Function GetTpPersPrg(ByRef Azienda As GoAzienda) As String
            ' A connection or read error returns "", the same as no row or a blank column, so
            ' callers cannot tell a failure from no customisation.
            Try
                Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                    cn.Open()
                    Using cmd As New SqlCommand("sp_ParamGen_Key", cn)
                        cmd.CommandType = CommandType.StoredProcedure
                        Using dr As SqlDataReader = cmd.ExecuteReader()
                            If dr.Read Then Return dr("TpPersPrg").ToString.Trim
                        End Using
                    End Using
                End Using
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>Replaces the characters a folder or file name cannot hold with "_".</summary>
        Public Function PathReplace(ByVal Name As String) As String
            ' Each of the nine characters \ / : * ? " < > | is replaced in turn. For example,
            ' "Fatt 1/2019: A" becomes "Fatt 1_2019_ A".
            For Each C As Char In "\/:*?""<>|"
                Name = Name.Replace(C, "_"c)
            Next
            Return Name
        End Function

        ''' <summary>
        ''' Downloads FileName from the FTP folder Server (ftp://host/path) into the temp folder
        ''' under its bare name. Returns True on error, False when downloaded.
        ''' </summary>
        Public Function DownloadFtpFile(ByVal Server As String, ByVal User As String, ByVal Password As String, ByVal FileName As String) As Boolean
            Try
                ' Binary mode copies the bytes unchanged.
                Dim Request As FtpWebRequest = CType(WebRequest.Create(FtpFileUrl(Server, FileName)), FtpWebRequest)
                Request.Method = WebRequestMethods.Ftp.DownloadFile
                Request.UseBinary = True
                Request.Credentials = New NetworkCredential(User, Password)
                ' FileMode.Create overwrites any file of the same name already in the temp folder.
                ' The three resources are disposed in reverse order when the Using ends.
                Using Response As FtpWebResponse = CType(Request.GetResponse(), FtpWebResponse),
                      Source As Stream = Response.GetResponseStream(),
                      Target As New FileStream(Path.Combine(Path.GetTempPath(), Path.GetFileName(FileName)), FileMode.Create)
                    Source.CopyTo(Target)
                End Using
                Return False
            Catch ex As Exception
                Return True
            End Try
        End Function

        ''' <summary>Deletes FileName from the FTP folder Server. Returns True on error.</summary>
        Public Function DeleteFtpFile(ByVal Server As String, ByVal User As String, ByVal Password As String, ByVal FileName As String) As Boolean
            Try
                ' An FTP error reply makes GetResponse throw a WebException, which returns True.
                ' The response is only opened and closed, not read.
                Dim Request As FtpWebRequest = CType(WebRequest.Create(FtpFileUrl(Server, FileName)), FtpWebRequest)
                Request.Method = WebRequestMethods.Ftp.DeleteFile
                Request.Credentials = New NetworkCredential(User, Password)
                Using Response As FtpWebResponse = CType(Request.GetResponse(), FtpWebResponse)
                End Using
                Return False
            Catch ex As Exception
                Return True
            End Try
        End Function

        Private Function FtpFileUrl(ByVal Server As String, ByVal FileName As String) As String
            Return Server.TrimEnd("/"c) & "/" & Path.GetFileName(FileName)
        End Function

    End Module

End Namespace
