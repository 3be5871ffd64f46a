Imports System.Diagnostics
Imports System.IO

' GalbeDex.exe started as the README starts it, from its folder, which also holds
' SendMailSMTP.exe (005) and the SendMailMAPI.exe stand-in (stubs/sendmailmapi); the request
' folder and scan time come from the registry.
Public Class FormRDSTests
    ''' <summary>
    ''' Each test run gets its own folders: one for the program copy, the request folder named in
    ''' the registry, and the two folders named by the environment variables below.
    ''' </summary>
    Private ReadOnly m_App As String = NewTempDir()
    Private ReadOnly m_Rds As String = NewTempDir()
    Private ReadOnly m_Outlook As String = NewTempDir()
    Private ReadOnly m_Mapi As String = NewTempDir()

    ''' <summary>
    ''' Writes one request file in which every field is prefixed by its length as six digits, so
    ''' "Oggetto" becomes "000007Oggetto" and an empty field "000000"; Client is the second field
    ''' and Body the eighth.
    ''' </summary>
    Private Sub Request(Name As String, Client As String, Optional Body As String = "Testo")
        Dim Fields As String() = {Name, Client, "", "a@dest.it", "", "", "Oggetto", Body, "", "0", "1"}
        File.WriteAllText(Path.Combine(m_Rds, Name), String.Concat(Fields.Select(Function(F) F.Length.ToString("000000") & F)))
    End Sub

    <Fact>
    Public Sub EachRequestGoesToItsMailProgramOrIsDeleted()
        For Each Part As String In {"008_GalbeDex/src", "005_SendMailSMTP/src", "stubs/sendmailmapi"}
            For Each FileName As String In Directory.GetFiles(Path.Combine(RepoRoot(), Part, "bin", "Debug", "net48"))
                File.Copy(FileName, Path.Combine(m_App, Path.GetFileName(FileName)), True)
            Next
        Next
        ' Marks every copied .exe executable, each path in quotes, so they can be started as
        ' processes on a Unix host.
        Process.Start("chmod", "+x """ & String.Join(""" """, Directory.GetFiles(m_App, "*.exe")) & """").WaitForExit()
        Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\TelmeRix\Plus\Parametri")
            Key.SetValue("RdsPath", m_Rds)
            Key.SetValue("RdsScanTime", 1)
            ' Flush puts the values in place before GalbeDex is started and reads them.
            Key.Flush()
        End Using
        ' These are set in this process so the started programs inherit them, and they are cleared
        ' only after GalbeDex has been stopped.
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_DIR", m_Outlook)
        Environment.SetEnvironmentVariable("SENDMAILMAPI_DIR", m_Mapi)
        Request("outlook.dat", "OUTLOOK-RDS")
        Request("mapi.dat", "MAPI-RDS")
        Request("altro.dat", "LOTUS")
        Request("nota.txt", "MAPI-RDS")
        ' 2500 lines of 18 characters give a 45000-character body, which gets the prefix "045000".
        Request("lungo.dat", "OUTLOOK-RDS", String.Concat(Enumerable.Repeat("Riga del listino" & vbCrLf, 2500)))

        Dim Program As Process = Process.Start(New ProcessStartInfo("mono", "GalbeDex.exe") With {.UseShellExecute = False, .WorkingDirectory = m_App})
        Try
            Dim Deadline As DateTime = DateTime.Now.AddSeconds(30)
            ' Polls every 200 ms for the expected end state. Exists is checked before GetFiles on
            ' "sent", because GetFiles would throw on a missing folder. Running past the 30
            ' seconds fails nothing by itself; the asserts below report what is left.
            Do Until (Directory.GetFiles(m_Rds).Length = 1 AndAlso Directory.GetFiles(m_Mapi).Length = 1 AndAlso
                      Directory.Exists(Path.Combine(m_Outlook, "sent")) AndAlso Directory.GetFiles(Path.Combine(m_Outlook, "sent"), "*.txt").Length = 2) OrElse
                      DateTime.Now > Deadline
                Threading.Thread.Sleep(200)
            Loop
        Finally
            StopProcess(Program)
        End Try
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_DIR", Nothing)
        Environment.SetEnvironmentVariable("SENDMAILMAPI_DIR", Nothing)

        ' Every .dat request, the LOTUS one included, is gone from the request folder, while the
        ' .txt file stays.
        Assert.Equal({"nota.txt"}, Directory.GetFiles(m_Rds).Select(Function(F) Path.GetFileName(F)))
        Assert.Equal({"mapi.dat"}, Directory.GetFiles(m_Mapi).Select(Function(F) Path.GetFileName(F)))
        Dim Sent As String() = Directory.GetFiles(Path.Combine(m_Outlook, "sent"))
        Assert.Equal(2, Sent.Length)
        ' Both OUTLOOK-RDS requests, the long one too, end up as sent files carrying the request's
        ' subject.
        Assert.All(Sent, Sub(F) Assert.Contains("Subject: Oggetto", File.ReadAllText(F)))
    End Sub
End Class
