Imports System.IO

' GoSendMailMessage.exe run with its arguments, as a user starts it.
Public Class Module1Tests
    ''' <summary>
    ''' The program is run from the test assembly's own folder, so the build must place
    ''' GoSendMailMessage.exe beside the test assembly.
    ''' </summary>
    Private ReadOnly m_Exe As String = Path.Combine(Path.GetDirectoryName(GetType(Module1Tests).Assembly.Location), "GoSendMailMessage.exe")

    <Fact>
    Public Sub WithoutArgumentsPrintsTheUsage()
        Dim Output As String = RunProgram(m_Exe, "")

        ' Run with no arguments, the program prints its usage text instead of sending, and that
        ' text starts with this heading.
        Assert.StartsWith("Utilizzo del programma GoSendMailMessage", Output)
        Assert.Contains("-DeleteAttachments: TRUE cancella allegati al termine dell'invio", Output)
    End Sub

    <Fact>
    Public Sub SendsBySmtpClientAndDeletesTheAttachments()
        Dim Attachment As String = Path.Combine(NewTempDir(), "Backup.log")
        File.WriteAllText(Attachment, "backup riuscito")
        Using Sink As New SmtpSink()
            ' The To list joins a valid address and a non-address with ';'. The exact To line
            ' checked later holds only the valid one, so the bad entry is dropped and the send
            ' still goes ahead. Both encryption switches are FALSE so the exchange with the local
            ' sink stays plain.
            Dim Output As String = RunProgram(m_Exe, "-SmtpServer 127.0.0.1 -SmtpPort " & Sink.Port & " -SmtpSSL FALSE -SmtpImplicitSSL FALSE " &
                "-To ""user@recipient.example;non-un-indirizzo"" -CC cc@recipient.example -Subject ""Mail di prova"" -Body ""<b>Testo</b>"" -BodyHtml TRUE " &
                "-Attachments """ & Attachment & """ -DeleteAttachments TRUE")

            ' A successful send prints nothing at all.
            Assert.Equal("", Output)
            Dim Mail As String = Sink.Messages().Single()
            Assert.Contains("From: mailer@sender.example", Mail)
            ' Carriage returns are stripped so the match holds whether headers end in CRLF or LF.
            ' The trailing line feed proves nothing follows the valid address.
            Assert.Contains("To: user@recipient.example" & vbLf, Mail.Replace(vbCr, ""))
            ' Compared ignoring case, so the header name may be written "CC" or "Cc".
            Assert.Contains("Cc: cc@recipient.example", Mail, StringComparison.OrdinalIgnoreCase)
            Assert.Contains("Subject: Mail di prova", Mail)
            Assert.Contains("text/html", Mail)
            Assert.Contains("Backup.log", Mail)
        End Using
        ' Checked after the Using block has ended; the file is gone because -DeleteAttachments
        ' TRUE was given.
        Assert.False(File.Exists(Attachment))
    End Sub

    <Fact>
    Public Sub KeepsTheAttachmentsUnlessAskedAndSkipsMissingOnes()
        Dim Attachment As String = Path.Combine(NewTempDir(), "Backup.log")
        File.WriteAllText(Attachment, "backup riuscito")
        Using Sink As New SmtpSink()
            ' The second attachment path does not exist. One message still arrives, so a missing
            ' file is skipped rather than stopping the send. Without -DeleteAttachments the
            ' existing file stays.
            RunProgram(m_Exe, "-SmtpServer 127.0.0.1 -SmtpPort " & Sink.Port & " -SmtpImplicitSSL FALSE -SmtpSSL FALSE -To user@recipient.example " &
                "-Attachments """ & Attachment & ";/non/esiste.txt""")

            Assert.Single(Sink.Messages())
        End Using
        Assert.True(File.Exists(Attachment))
    End Sub

    <Theory>
    <InlineData("-From """" -To user@recipient.example", "Paramentro -From non specificato")>
    <InlineData("-Subject Prova", "Paramentro -To non specificato")>
    Public Sub RefusesAMissingSenderOrRecipient(Arguments As String, Expected As String)
        Assert.Equal(Expected, RunProgram(m_Exe, Arguments).Trim())
    End Sub

    <Fact>
    Public Sub ReportsASendFailure()
        ' FreePort gives a port nobody listens on, so the connection fails and the program prints
        ' a line starting with "Errore:".
        Dim Output As String = RunProgram(m_Exe, "-SmtpServer 127.0.0.1 -SmtpPort " & FreePort() & " -SmtpImplicitSSL FALSE -To user@recipient.example")

        Assert.StartsWith("Errore:", Output)
    End Sub
End Class
