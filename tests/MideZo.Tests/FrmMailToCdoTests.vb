Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports MideZo

' CDO path: with MailImpSsl set, FrmMailTo sends its test mail through CDO (stand-in in
' stubs/cdo) to the implicit-TLS mail server (stubs/smtps).
Public Class FrmMailToCdoTests
    <Fact>
    Public Sub ImplicitSslSendsThroughCdo()
        Dim Boxes As New MessageBoxes()
        Using Sql As New SqlStandIn(), Sink As New SmtpsSink()
            ' The SmtpUsers row for ABC has MailSsl and MailImpSsl both 1, which sends through
            ' CDO. Its port and login come from the sink, so authentication against it succeeds.
            Sql.Execute("Plus", "INSERT INTO SmtpUsers (SmtpUser, MailServer, MailFrom, MailUser, MailPassword, MailPort, MailSsl, MailImpSsl, MailProtocol) " &
                                "VALUES ('ABC', '127.0.0.1', 'ufficio@ditta.example', '" & SmtpsSink.User & "', '" & SmtpsSink.Password & "', " & Sink.Port & ", 1, 1, '')")
            Using Form As New FrmMailTo()
                Form.Show()
                ' Set by reflection after Show has run Load, so the click uses company Ditta01 and
                ' SMTP user ABC in place of the runner's own command line.
                GetType(FrmMailTo).GetField("m_CommandLineArgs", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, {"Ditta01", "ABC"})
                Boxes.Run(Sub() CType(Form.Controls.Find("btnOK", True)(0), Button).PerformClick())
            End Using

            Assert.Equal({"Mail inviata correttamente a utente.test@posta.example"}, Boxes.Texts)
            ' Assert.Single fails on zero or several messages and returns the only one for the
            ' header checks.
            Dim Mail As String = Assert.Single(Sink.Messages())
            Assert.Contains("From: ufficio@ditta.example", Mail)
            ' The recipient is matched on the X-RcptTo line stored with the message.
            Assert.Contains("X-RcptTo: utente.test@posta.example", Mail)
            Assert.Contains("Subject: Messaggio di prova", Mail)
        End Using
    End Sub
End Class
