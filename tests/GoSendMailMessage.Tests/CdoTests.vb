Imports System.Diagnostics
Imports System.IO

' GoSendMailMessage.exe with its default implicit SSL sends through CDO (stand-in in
' stubs/cdo) to the implicit-TLS mail server (stubs/smtps).
Public Class CdoTests
    ''' <summary>
    ''' The program is expected to sit beside the test assembly.
    ''' </summary>
    Private ReadOnly m_Exe As String = Path.Combine(Path.GetDirectoryName(GetType(CdoTests).Assembly.Location), "GoSendMailMessage.exe")

    <Fact>
    Public Sub DefaultImplicitSslSendsThroughCdo()
        Dim Attachment As String = Path.Combine(NewTempDir(), "Backup.log")
        File.WriteAllText(Attachment, "backup riuscito")
        Using Sink As New SmtpsSink()
            ' The second To entry is not an address; the mail must still go out to the valid
            ' recipients.
            Dim Output As String = RunProgram(m_Exe, "-SmtpServer 127.0.0.1 -SmtpPort " & Sink.Port & " -SmtpUser " & SmtpsSink.User & " -SmtpPassword " & SmtpsSink.Password &
                " -To ""user@recipient.example;non-un-indirizzo"" -CC cc@recipient.example -Bcc bcc@recipient.example -Subject ""Mail di prova"" " &
                "-Body ""<b>Testo</b>"" -BodyHtml TRUE -Attachments """ & Attachment & """")

            ' An empty output means the program reported nothing.
            Assert.Equal("", Output)
            ' Removing CR lets the checks below end header lines with vbLf alone.
            Dim Mail As String = Sink.Messages().Single().Replace(vbCr, "")
            Assert.Contains("From: mailer@sender.example", Mail)
            ' The trailing vbLf proves the To header holds only the valid address.
            Assert.Contains("To: user@recipient.example" & vbLf, Mail)
            Assert.Contains("Cc: cc@recipient.example", Mail)
            ' X-RcptTo lists the envelope recipients, so the Bcc appears here but in no visible
            ' header.
            Assert.Contains("X-RcptTo: user@recipient.example, cc@recipient.example, bcc@recipient.example", Mail)
            Assert.Contains("Subject: Mail di prova", Mail)
            Assert.Contains("text/html", Mail)
            Assert.Contains("filename=Backup.log", Mail)
        End Using
        ' Sending leaves the attachment file in place.
        Assert.True(File.Exists(Attachment))
    End Sub
End Class
