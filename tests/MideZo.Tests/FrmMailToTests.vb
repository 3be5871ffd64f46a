Imports System.Reflection
Imports System.Windows.Forms
Imports MideZo

' FrmMailTo sends its test mail with the SMTP profile it reads through the SQL Server
' stand-in (sp_ParamGen_Key in the company database, sp_SmtpUsers_Key in Plus) to the SMTP sink.
Public Class FrmMailToTests
    Implements IDisposable

    Private ReadOnly m_Sql As New SqlStandIn()
    Private ReadOnly m_Sink As New SmtpSink()
    Private ReadOnly m_Boxes As New MessageBoxes()

    Public Sub New()
        m_Sql.Execute("Plus", "INSERT INTO SmtpUsers (SmtpUser, MailServer, MailFrom, MailUser, MailPassword, MailPort, MailSsl, MailImpSsl, MailProtocol) " &
                              "VALUES ('ABC', '127.0.0.1', 'ufficio@ditta.example', 'ufficio', 'segreta', " & m_Sink.Port & ", 0, 0, '')")
    End Sub

    ''' <summary>Opens the form as the program does, with Argument in place of the command line's
    ''' "Ditta,SmtpUser" (the test runner's own command line is what Load reads here), and clicks OK.</summary>
    Private Sub ClickOk(Argument As String)
        Using Form As New FrmMailTo()
            Form.Show()
            GetType(FrmMailTo).GetField("m_CommandLineArgs", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, Argument.Split(","c))
            m_Boxes.Run(Sub() CType(Form.Controls.Find("btnOK", True)(0), Button).PerformClick())
        End Using
    End Sub

    <Fact>
    Public Sub SendsTheTestMailWithTheSmtpUserGiven()
        ClickOk("Ditta01,ABC")

        Assert.Equal({"Mail inviata correttamente a utente.test@posta.example"}, m_Boxes.Texts)
        Dim Mail As String = Assert.Single(m_Sink.Messages())
        Assert.Contains("From: ufficio@ditta.example", Mail)
        Assert.Contains("To: utente.test@posta.example", Mail)
        Assert.Contains("Subject: Messaggio di prova", Mail)
    End Sub

    <Fact>
    Public Sub WithoutSmtpUserTakesTheCompanyDefault()
        m_Sql.Execute("Ditta01", "INSERT INTO ParamGen (MailSmtpUser) VALUES ('ABC')")

        ClickOk("Ditta01,")

        Assert.Equal({"Mail inviata correttamente a utente.test@posta.example"}, m_Boxes.Texts)
        Assert.Contains("From: ufficio@ditta.example", Assert.Single(m_Sink.Messages()))
    End Sub

    <Fact>
    Public Sub UnknownSmtpUserStopsTheSend()
        ClickOk("Ditta01,XYZ")

        Assert.Equal({"Impostare il nome del server SMTP"}, m_Boxes.Texts)
        Assert.Empty(m_Sink.Messages())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Sink.Dispose()
        m_Sql.Dispose()
    End Sub
End Class
