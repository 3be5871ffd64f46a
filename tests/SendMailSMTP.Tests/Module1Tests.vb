Imports System.IO

' SendMailSMTP.exe run on a request file, against the SQL Server stand-in and the
' SMTP sink (SMTP) or the Outlook stand-in (OUTLOOK-RDS, stubs/outlook).
Public Class Module1Tests
    Implements IDisposable

    ''' <summary>
    ''' Path of the built program, found from the repository root; RunProgram starts it under mono
    ''' with the program's own folder as working directory.
    ''' </summary>
    Private ReadOnly m_Exe As String = Path.Combine(RepoRoot(), "005_SendMailSMTP", "src", "bin", "Debug", "net48", "SendMailSMTP.exe")
    ''' <summary>
    ''' Holds the request file and its .att attachment files. xUnit builds a new instance for each
    ''' test, so every test starts with an empty folder and the final Directory.GetFiles checks see
    ''' only that test's files.
    ''' </summary>
    Private ReadOnly m_Dir As String = NewTempDir()
    ''' <summary>
    ''' Folder named to the program by OUTLOOK_STANDIN_DIR: tests write accounts.txt into it and
    ''' read the sent or shown subfolders that appear there.
    ''' </summary>
    Private ReadOnly m_Outlook As String = NewTempDir()
    ''' <summary>
    ''' Eight hex digits of a GUID (format N has no hyphens) that keep the request and attachment
    ''' names of one test apart from other tests' files in the shared system temp folder.
    ''' </summary>
    Private ReadOnly m_Name As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    ''' <summary>
    ''' Set on this process before any run; RunProgram starts the program without the shell, so the
    ''' program inherits this variable.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_DIR", m_Outlook)
    End Sub

    ''' <summary>Writes a request file as its writers do: each field a 6-digit length, then the text.</summary>
    Private Function Request(ParamArray Fields As String()) As String
        ' The name is the same for every call within one test instance, so a second Request call
        ' overwrites the first file; the space in it is what Run turns into %.
        Dim FileName As String = Path.Combine(m_Dir, "richiesta " & m_Name & ".dat")
        ' Worked example: fields "M1" and "" become "000002M1000000"; the 45000-character body of
        ' the long-body test is written as 045000 followed by its text.
        File.WriteAllText(FileName, String.Concat(Fields.Select(Function(F) F.Length.ToString("000000") & F)))
        Return FileName
    End Function

    ''' <summary>The SQL Server stand-in, its Connessione written to the registry file at once for the program run next.</summary>
    Private Function StartSql() As SqlStandIn
        Dim Sql As New SqlStandIn()
        ' Creating SqlStandIn starts the server and writes Connessione; flushing the key again
        ' puts the value on disk before the program, a separate process, reads it.
        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\TelmeRix\Plus\Parametri").Flush()
        Return Sql
    End Function

    Private Function Run(FileName As String) As String
        ' Each space in the path is sent as %, so the path travels as one unquoted argument: a
        ' file named "richiesta ab12cd34.dat" reaches the program as "richiesta%ab12cd34.dat".
        Return RunProgram(m_Exe, FileName.Replace(" ", "%"))
    End Function

    <Fact>
    Public Sub SmtpRequestIsSentToEveryRecipientWithItsAttachments()
        ' Fields after the id and mode are account, To, Cc, Bcc, subject, body and attachment
        ' names, then two flags; account S01 is the SmtpUsers row seeded next, pointed at the
        ' sink's port.
        Using Sql As SqlStandIn = StartSql(), Sink As New SmtpSink()
            Sql.Execute("Plus", "INSERT INTO SmtpUsers (SmtpUser, MailServer, MailUser, MailPassword, MailPort, MailSsl, MailImpSsl, MailFrom, MailCcn) " &
                        "VALUES ('S01', '127.0.0.1', 'mailer', 'segreta', " & Sink.Port & ", 0, 0, 'ufficio@mittente.it', 'archivio@mittente.it')")
            ' Attachment files are named by request id plus 1-based position, so the second listed
            ' name takes its content from M12.att, as the base64 check below shows.
            File.WriteAllText(Path.Combine(m_Dir, "M11.att"), "primo allegato")
            File.WriteAllText(Path.Combine(m_Dir, "M12.att"), "secondo allegato")
            Dim FileName As String = Request("M1", "SMTP", "S01", "a@dest.it;b@dest.it", "c@dest.it", "d@dest.it",
                                             "Offerta", "Testo", m_Name & "a.txt;" & m_Name & "b.txt", "0", "0")

            ' The program prints nothing on success or in the refused cases below, so empty output
            ' shows only that no error text was printed.
            Assert.Equal("", Run(FileName))

            ' Single: one mail carries all recipients, not one mail per address.
            Dim Mail As String = Sink.Messages().Single()
            Assert.Contains("From: ufficio@mittente.it", Mail)
            Assert.Contains("To: a@dest.it, b@dest.it", Mail)
            Assert.Contains("Cc: c@dest.it", Mail)
            ' aiosmtpd adds X-RcptTo with the envelope recipients: the To and Cc addresses, the
            ' Bcc address that no header shows, then the account's MailCcn.
            Assert.Contains("X-RcptTo: a@dest.it, b@dest.it, c@dest.it, d@dest.it, archivio@mittente.it", Mail)
            Assert.Contains("Subject: Offerta", Mail)
            Assert.Contains("filename=" & m_Name & "b.txt", Mail)
            Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("secondo allegato")), Mail)
            ' After the send, the request file and both .att files are gone.
            Assert.Empty(Directory.GetFiles(m_Dir))
            ' No copy under the first listed attachment name is left in the system temp folder
            ' either.
            Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), m_Name & "a.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub RequestWithoutAttachmentsIsSent()
        Using Sql As SqlStandIn = StartSql(), Sink As New SmtpSink()
            Sql.Execute("Plus", "INSERT INTO SmtpUsers (SmtpUser, MailServer, MailUser, MailPort, MailSsl, MailImpSsl, MailFrom) " &
                        "VALUES ('S01', '127.0.0.1', 'mailer', " & Sink.Port & ", 0, 0, 'ufficio@mittente.it')")
            ' MailPassword and MailCcn are left out of the seeded row, and the Cc, Bcc and
            ' attachment fields are empty.
            Dim FileName As String = Request("M2", "SMTP", "S01", "a@dest.it", "", "", "Avviso", "Testo", "", "0", "0")

            Assert.Equal("", Run(FileName))

            Assert.Contains("Subject: Avviso", Sink.Messages().Single())
            Assert.False(File.Exists(FileName))
        End Using
    End Sub

    <Fact>
    Public Sub RequestWithABodyOver32767BytesIsSent()
        Using Sql As SqlStandIn = StartSql(), Sink As New SmtpSink()
            Sql.Execute("Plus", "INSERT INTO SmtpUsers (SmtpUser, MailServer, MailUser, MailPort, MailSsl, MailImpSsl, MailFrom) " &
                        "VALUES ('S01', '127.0.0.1', 'mailer', " & Sink.Port & ", 0, 0, 'ufficio@mittente.it')")
            ' 2500 lines of 18 characters make a 45000-character body, past 32767, the largest
            ' Int16.
            Dim FileName As String = Request("M3", "SMTP", "S01", "a@dest.it", "", "", "Listino", String.Concat(Enumerable.Repeat("Riga del listino" & vbCrLf, 2500)), "", "0", "0")

            Assert.Equal("", Run(FileName))

            Assert.Contains("Subject: Listino", Sink.Messages().Single())
            Assert.False(File.Exists(FileName))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownSmtpAccountSendsNothing()
        Using Sql As SqlStandIn = StartSql(), Sink As New SmtpSink()
            ' No SmtpUsers row is seeded, so account XYZ is not found: nothing reaches the sink,
            ' yet the request file is still deleted.
            Dim FileName As String = Request("M3", "SMTP", "XYZ", "a@dest.it", "", "", "Avviso", "Testo", "", "0", "0")

            Assert.Equal("", Run(FileName))

            Assert.Empty(Sink.Messages())
            Assert.False(File.Exists(FileName))
        End Using
    End Sub

    <Fact>
    Public Sub RequestWithoutIdOrRecipientIsLeftAlone()
        File.WriteAllText(Path.Combine(m_Dir, "M41.att"), "allegato")
        ' The first request has no To and the second has no id. Both are written to the same file
        ' name, so the check on NoId covers the file left after both runs.
        Dim NoTo As String = Request("M4", "OUTLOOK-RDS", "", "", "", "", "Avviso", "Testo", "a.txt", "0", "1")
        Assert.Equal("", Run(NoTo))
        Dim NoId As String = Request("", "OUTLOOK-RDS", "", "a@dest.it", "", "", "Avviso", "Testo", "", "0", "1")
        Assert.Equal("", Run(NoId))

        Assert.True(File.Exists(NoId))
        ' M41.att, the first attachment of the request without recipients, is not consumed.
        Assert.True(File.Exists(Path.Combine(m_Dir, "M41.att")))
        Assert.False(Directory.Exists(Path.Combine(m_Outlook, "sent")))
        ' A request path that does not exist also yields no output.
        Assert.Equal("", Run(Path.Combine(m_Dir, "mancante.dat")))
    End Sub

    <Fact>
    Public Sub OutlookRequestIsSentFromTheNamedAccount()
        ' accounts.txt lists one account per line. The request names "ufficio vendite" in lower
        ' case, and the Account line uses the listed spelling, so the match ignores case.
        File.WriteAllText(Path.Combine(m_Outlook, "accounts.txt"), "Personale" & vbLf & "Ufficio Vendite" & vbLf)
        File.WriteAllText(Path.Combine(m_Dir, "M51.att"), "listino")
        Dim FileName As String = Request("M5", "OUTLOOK-RDS", "ufficio vendite", "a@dest.it;b@dest.it", "c@dest.it", "d@dest.it",
                                         "Listino", "Riga 1" & vbCrLf & "Riga 2", m_Name & ".txt", "1", "1")

        Assert.Equal("", Run(FileName))

        Dim Sent As String = Directory.GetFiles(Path.Combine(m_Outlook, "sent"), "*.txt").Single()
        ' Recipient lists keep their ";" here, unlike the SMTP headers; with both flags at 1, the
        ' CRLF in the body becomes <br> inside the HTML wrapper.
        Assert.Equal({"Account: Ufficio Vendite", "To: a@dest.it;b@dest.it", "CC: c@dest.it", "BCC: d@dest.it", "Subject: Listino",
                      "Attachment: " & m_Name & ".txt", "HtmlBody:", "<html><body lang=IT><div>Riga 1<br>Riga 2</div></body></html>"},
                     File.ReadAllLines(Sent))
        ' A sent item's attachments go to a folder named like its .txt with .files, holding
        ' M51.att's content under the listed name.
        Assert.Equal("listino", File.ReadAllText(Path.Combine(Sent.Replace(".txt", ".files"), m_Name & ".txt")))
        Assert.False(Directory.Exists(Path.Combine(m_Outlook, "shown")))
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), m_Name & ".txt")))
        Assert.Empty(Directory.GetFiles(m_Dir))
    End Sub

    <Fact>
    Public Sub OutlookRequestNotToSendNowIsShown()
        ' With both flags at 0 and an empty account, the item is written to shown with an empty
        ' Account line, no Attachment line and a plain Body.
        Dim FileName As String = Request("M6", "OUTLOOK-RDS", "", "a@dest.it", "", "", "Bozza", "Testo", "", "0", "0")

        Assert.Equal("", Run(FileName))

        Dim Shown As String = Directory.GetFiles(Path.Combine(m_Outlook, "shown"), "*.txt").Single()
        Assert.Equal({"Account: ", "To: a@dest.it", "CC: ", "BCC: ", "Subject: Bozza", "Body:", "Testo"}, File.ReadAllLines(Shown))
        Assert.False(Directory.Exists(Path.Combine(m_Outlook, "sent")))
    End Sub

    ''' <summary>
    ''' Clears the variable so later test classes in this process do not inherit this test's folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_DIR", Nothing)
    End Sub
End Class
