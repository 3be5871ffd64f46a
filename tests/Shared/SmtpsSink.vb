Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The implicit-TLS mail server (stubs/smtps/smtps_sink.py) on a free port, signing in only User and
''' Password, with a new self-signed certificate for 127.0.0.1. The certificate is trusted the way a
''' user trusts one: it is added to Mono's user trust store (cert-sync --user), kept in a new folder
''' that XDG_CONFIG_HOME names for this test process and the programs it starts.
''' </summary>
Public Class SmtpsSink
    Implements IDisposable

    Public Const User As String = "mailer", Password As String = "segreta"
    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly m_Dir As String = NewTempDir()
    Private ReadOnly m_ConfigHome As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
    Private ReadOnly m_Process As Process

    Public Sub New()
        Dim Cert As String = Path.Combine(m_Dir, "cert.pem"), Key As String = Path.Combine(m_Dir, "key.pem")
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -days 1 -subj /CN=127.0.0.1 -addext subjectAltName=IP:127.0.0.1 -keyout """ & Key & """ -out """ & Cert & """")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(m_Dir, "config"))
        Run("cert-sync", "--quiet --user """ & Cert & """")
        m_Process = StartListening(Python, """" & Path.Combine(RepoRoot(), "stubs", "smtps", "smtps_sink.py") & """ " & Port & " """ & Cert & """ """ & Key & """ """ &
                                   Path.Combine(m_Dir, "maildir") & """ " & User & " " & Password, Port)
    End Sub

    Private Shared Sub Run(FileName As String, Arguments As String)
        Using Started As Process = Process.Start(New ProcessStartInfo(FileName, Arguments) With {.UseShellExecute = False, .RedirectStandardError = True})
            Started.StandardError.ReadToEnd()
            Started.WaitForExit()
        End Using
    End Sub

    ''' <summary>Every mail received so far, as its raw text.</summary>
    Public Function Messages() As List(Of String)
        Dim NewDir As String = Path.Combine(m_Dir, "maildir", "new")
        Return If(Directory.Exists(NewDir), Directory.GetFiles(NewDir).Select(Function(F) File.ReadAllText(F)).ToList(), New List(Of String))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProcess(m_Process)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", m_ConfigHome)
    End Sub
End Class
