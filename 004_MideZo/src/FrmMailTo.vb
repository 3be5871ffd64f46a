' Sends one test e-mail to an address typed by the user. On load, the first command-line argument
' is split on commas into a database name and an SMTP user code, kept in m_CommandLineArgs.
' Clicking OK checks that there are exactly two values and a recipient, then calls SendMail.
' SendMail builds a SQL Server connection string from a registry value and takes the SMTP user
' from the argument or from the named database. It then loads that user's mail settings from the
' Plus database and sends through CDO when implicit SSL is set, or through System.Net.Mail
' otherwise. Each outcome, including any exception, is shown in a message box.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Mail

Public Class FrmMailTo

    ''' <summary>
    ''' Element 0 is the database name and element 1 the SMTP user code; the array is empty when no
    ''' argument was passed, so btnOK_Click rejects it.
    ''' </summary>
    Dim m_CommandLineArgs() As String

    Private Sub FrmMailTo_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' GetCommandLineArgs puts the executable path at index 0, so a length under 2 means no
        ' arguments; for example "Ditta1,ABC" later splits into two elements.
        If Environment.GetCommandLineArgs().Length < 2 Then
            m_CommandLineArgs = New String() {}
        Else
            ' Only the first argument is split and any further ones are ignored; "Db1,,X" gives
            ' three elements and fails the count check in btnOK_Click.
            Dim Args As String() = Environment.GetCommandLineArgs(1).Split(","c)
            m_CommandLineArgs = Args
            Me.Text = "Invio mail di test: " & Environment.GetCommandLineArgs(1)
        End If
        txtMailTo.Text = "utente.test@posta.example"

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        Dim MailTo As String

        ' A second value that is blank after Trim still passes this check and makes SendMail read
        ' the user from the database.
        If m_CommandLineArgs.Length <> 2 Then
            MsgBox("Errore nella linea di comando", MsgBoxStyle.Information)
            Exit Sub
        End If

        MailTo = txtMailTo.Text.Trim
        If String.IsNullOrEmpty(MailTo) Then
            MsgBox("Inserire l'indirizzo e-mail del destinatario", MsgBoxStyle.Information)
            Exit Sub
        End If

        SendMail(m_CommandLineArgs(0).Trim, m_CommandLineArgs(1).Trim, MailTo)

    End Sub

    ''' <summary>
    ''' End terminates the whole process at once, not just this form.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        End
    End Sub

    Private Sub SendMail(NomeDb As String, SmtpUser As String, MailTo As String)
        Dim ConnessioneMain As String = ""

        Dim Connessione() As String
        Try
            ' GetValue returns Nothing when the value is missing, so ToString throws and the Catch
            ' reports it as a send error.
            Connessione = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "Connessione", Nothing).ToString().Split(CChar(";"))

            ' Rebuilds the string from its ';'-separated parts, dropping empty parts and any part
            ' containing "PROVIDER" in any case; "Provider=SQLOLEDB;Data Source=S1;;" becomes
            ' "Data Source=S1;".
            For i As Integer = 0 To UBound(Connessione)
                If (Connessione(i).Trim <> "") And (Not Connessione(i).ToUpper.Contains("PROVIDER")) Then
                    ConnessioneMain = ConnessioneMain & Connessione(i).Trim & ";"
                End If
            Next i

            Dim StmpUsr As String = ""
            Dim SmtpSrv As String = ""
            Dim Recipient As String = ""
            Dim User As String = ""
            Dim Password As String = ""
            Dim Port As Short = 0
            Dim Ssl As Boolean = False
            Dim ImpSsl As Boolean = False
            Dim Prt As String = ""

            Dim Oggetto As String = "Messaggio di prova"

            If String.IsNullOrEmpty(ConnessioneMain) Then
                MsgBox("Stringa connessione SQL non presente - Eseguire PlusEdit come amministratore e confermare")
                Exit Sub
            End If

            If Not String.IsNullOrEmpty(SmtpUser) Then
                StmpUsr = SmtpUser
            Else
                ' The Database keyword is appended after the registry parts, and the first row of
                ' sp_ParamGen_Key supplies MailSmtpUser.
                Using cn As New SqlConnection(ConnessioneMain & "Database=" & NomeDb & ";")
                    cn.Open()
                    Using cmd As New SqlCommand("sp_ParamGen_Key", cn)
                        cmd.CommandType = CommandType.StoredProcedure
                        Dim dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.Read Then
                            StmpUsr = dr("MailSmtpUser").ToString.Trim
                        End If
                        dr.Close()
                    End Using
                End Using
            End If

            If String.IsNullOrEmpty(StmpUsr) Then
                MsgBox("User SMTP non presente")
                Exit Sub
            End If

            ' The SMTP settings always come from the Plus database, whatever NomeDb is.
            Using cn As New SqlConnection(ConnessioneMain & "Database=Plus;")
                cn.Open()
                Using cmd As New SqlCommand("sp_SmtpUsers_Key", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    With cmd
                        ' Size 3 on an input VarChar parameter truncates a longer user code to its
                        ' first three characters.
                        .Parameters.Add("SmtpUser", SqlDbType.VarChar, 3)
                        .Parameters("SmtpUser").Direction = ParameterDirection.Input
                        .Parameters("SmtpUser").Value = StmpUsr
                    End With
                    Dim dr As SqlDataReader = cmd.ExecuteReader()
                    ' With no matching row the defaults stay and the empty-server check stops the
                    ' send; a DBNull in MailPort, MailSsl or MailImpSsl makes the conversion throw
                    ' into the Catch.
                    If dr.Read Then
                        SmtpSrv = dr("MailServer").ToString.Trim
                        Recipient = dr("MailFrom").ToString.Trim
                        User = dr("MailUser").ToString.Trim
                        Password = dr("MailPassword").ToString.Trim
                        Port = CShort(dr("MailPort"))
                        Ssl = CBool(dr("MailSsl"))
                        ImpSsl = CBool(dr("MailImpSsl"))
                        Prt = dr("MailProtocol").ToString.Trim
                    End If
                    dr.Close()
                End Using
            End Using

            If SmtpSrv = "" Then
                MsgBox("Impostare il nome del server SMTP")
                Exit Sub
            End If

            If Recipient = "" Then
                MsgBox("Impostare l'indirizzo per l'invio della posta")
                Exit Sub
            End If

            ' CDO is late-bound here; sendusing 2 sends over the network, smtpauthenticate 1
            ' selects basic authentication, and Port is passed even when it is 0.
            If ImpSsl Then
                'IMPLICIT SSL
                Dim ObjMessage As Object
                Dim ObjConfiguration As Object
                ObjMessage = CreateObject("CDO.Message")
                ObjConfiguration = CreateObject("CDO.Configuration")
                With ObjConfiguration.Fields
                    .Item("http://schemas.microsoft.com/cdo/configuration/smtpserver") = SmtpSrv
                    .Item("http://schemas.microsoft.com/cdo/configuration/smtpserverport") = Port
                    .Item("http://schemas.microsoft.com/cdo/configuration/smtpusessl") = True
                    .Item("http://schemas.microsoft.com/cdo/configuration/sendusername") = User
                    .Item("http://schemas.microsoft.com/cdo/configuration/sendpassword") = Password
                    .Item("http://schemas.microsoft.com/cdo/configuration/sendusing") = 2
                    .Item("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate") = 1
                    .Update()
                End With

                With ObjMessage
                    .Configuration = ObjConfiguration
                    .From = Recipient
                    .To = MailTo
                    .Subject = Oggetto
                    .TextBody = Oggetto
                    .Send()
                End With
                ObjConfiguration = Nothing
                ObjMessage = Nothing

            Else
                'STARTTLS => SSL/TLS (SMTPSSL)

                Using msg As New MailMessage()
                ' Recipient holds the MailFrom column, so it is the sender address; MailAddress
                ' throws on a malformed value.
                msg.From = New MailAddress(Recipient)
                With msg
                    .To.Add(MailTo)
                    .Subject = Oggetto
                    .Body = Oggetto

                    .IsBodyHtml = False
                End With
                Using client As SmtpClient = New SmtpClient(SmtpSrv)
                ' A stored port of 0 keeps SmtpClient's default port.
                If Port <> 0 Then client.Port = Port
                client.EnableSsl = Ssl

                ' SecurityProtocol is process-wide, so the choice also applies to later
                ' connections; any other Prt value leaves the current setting as it is.
                Select Case Prt
                    Case "1"
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Ssl3
                    Case "2"
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls
                    Case "3"
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11
                    Case "4"
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                End Select

                ' With no stored user name, the current Windows account's credentials are used.
                If User.Trim <> "" Then
                    client.UseDefaultCredentials = False
                    client.Credentials = New NetworkCredential(User, Password)
                Else
                    client.UseDefaultCredentials = True
                End If

                client.Send(msg)
                End Using
                End Using

            End If
            ' Reached only when no check exited early and no send call threw.
            MsgBox("Mail inviata correttamente a " & MailTo)
        Catch ex As Exception
            MsgBox("Errore invio mail - " & ex.Message)
        End Try

    End Sub

End Class
