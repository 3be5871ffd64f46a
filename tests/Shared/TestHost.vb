' Test helpers shared by every test project (linked into each): the repository's folders,
' the stand-ins from stubs/ started on free ports of 127.0.0.1, and message boxes answered.
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public Module TestHost
    Public Const Python As String = "/usr/bin/python3"

    Public Function RepoRoot() As String
        Dim Dir As String = Path.GetDirectoryName(GetType(TestHost).Assembly.Location)
        Do Until Directory.Exists(Path.Combine(Dir, "stubs"))
            Dir = Path.GetDirectoryName(Dir)
        Loop
        Return Dir
    End Function

    Public Function NewTempDir() As String
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "gotest-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function

    Private ReadOnly m_Random As New Random()

    ''' <summary>A free port of 127.0.0.1 below 32768, since the code keeps ports in Int16 fields.</summary>
    Public Function FreePort() As Integer
        Do
            Dim Port As Integer = m_Random.Next(20000, 32767)
            Try
                Dim Listener As New TcpListener(IPAddress.Loopback, Port)
                Listener.Start()
                Listener.Stop()
                Return Port
            Catch ex As SocketException
            End Try
        Loop
    End Function

    ''' <summary>Starts a process and waits until it listens on Port (127.0.0.1).</summary>
    Public Function StartListening(FileName As String, Arguments As String, Port As Integer) As Process
        Dim Info As New ProcessStartInfo(FileName, Arguments) With {.UseShellExecute = False, .RedirectStandardError = True}
        Dim Started As Process = Process.Start(Info)
        Dim Deadline As DateTime = DateTime.Now.AddSeconds(20)
        Do
            Try
                Using Client As New TcpClient()
                    Client.Connect(IPAddress.Loopback, Port)
                    Return Started
                End Using
            Catch ex As SocketException
                If Started.HasExited OrElse DateTime.Now > Deadline Then
                    Throw New InvalidOperationException(FileName & " " & Arguments & ": " & If(Started.HasExited, Started.StandardError.ReadToEnd(), "no answer"))
                End If
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Function

    Public Sub StopProcess(Started As Process)
        If Started IsNot Nothing AndAlso Not Started.HasExited Then Started.Kill()
    End Sub

    ''' <summary>Waits (at most Seconds) until Condition holds; False when it never did.</summary>
    Public Function WaitFor(Condition As Func(Of Boolean), Optional Seconds As Integer = 40) As Boolean
        Dim Deadline As DateTime = DateTime.Now.AddSeconds(Seconds)
        Do
            If Condition() Then Return True
            If DateTime.Now > Deadline Then Return False
            Threading.Thread.Sleep(200)
        Loop
    End Function

    ''' <summary>The messages of the services' event log (MONO_EVENTLOG_TYPE), oldest first.</summary>
    Public Function EventLogMessages() As List(Of String)
        For Attempt As Integer = 1 To 5
            Try
                Using Events As New EventLog("Application")
                    Return Events.Entries.Cast(Of EventLogEntry)().Select(Function(E) E.Message.Trim()).ToList()
                End Using
            Catch ex As Exception When Attempt < 5
                Threading.Thread.Sleep(100)     ' an entry being written meanwhile
            Catch ex As InvalidOperationException
            End Try
        Next
        Return New List(Of String)
    End Function

    ''' <summary>Runs a program to its end (under Mono for .exe files) and returns what it printed.</summary>
    Public Function RunProgram(Exe As String, Arguments As String, Optional WorkDir As String = Nothing) As String
        Dim Info As New ProcessStartInfo("mono", """" & Exe & """ " & Arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True,
            .WorkingDirectory = If(WorkDir, Path.GetDirectoryName(Exe))}
        Using Run As Process = Process.Start(Info)
            Dim Output As String = Run.StandardOutput.ReadToEnd() & Run.StandardError.ReadToEnd()
            If Not Run.WaitForExit(120000) Then Run.Kill()
            Return Output
        End Using
    End Function
End Module

''' <summary>An SMTP sink on 127.0.0.1 (Debian's aiosmtpd) that keeps each mail it gets as a file.</summary>
Public Class SmtpSink
    Implements IDisposable

    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly MailDir As String = Path.Combine(NewTempDir(), "maildir")
    Private ReadOnly m_Process As Process

    Public Sub New()
        m_Process = StartListening(Python, "-m aiosmtpd -n -l 127.0.0.1:" & Port & " -c aiosmtpd.handlers.Mailbox " & MailDir, Port)
    End Sub

    ''' <summary>Every mail received so far, as its raw text.</summary>
    Public Function Messages() As List(Of String)
        Dim Result As New List(Of String)
        Dim NewDir As String = Path.Combine(MailDir, "new")
        If Directory.Exists(NewDir) Then
            For Each FileName As String In Directory.GetFiles(NewDir)
                Result.Add(File.ReadAllText(FileName))
            Next
        End If
        Return Result
    End Function

    ''' <summary>Every mail received so far, with its base64 parts decoded (UTF-8).</summary>
    Public Function DecodedMessages() As List(Of String)
        Return Messages().Select(Function(Raw) Text.RegularExpressions.Regex.Replace(Raw, "(?s)(Content-Transfer-Encoding: base64\r?\n(?:[^\r\n]+\r?\n)*\r?\n)([A-Za-z0-9+/=\r\n]+)",
            Function(M) M.Groups(1).Value & Text.Encoding.UTF8.GetString(Convert.FromBase64String(M.Groups(2).Value.Replace(vbCr, "").Replace(vbLf, ""))))).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProcess(m_Process)
    End Sub
End Class

''' <summary>Answers every message box that code shows while Run is running (Yes where it asks, else closes it), and keeps their texts.</summary>
Public Class MessageBoxes
    Public ReadOnly Texts As New List(Of String)

    Public Sub Run(Action As Action)
        Dim Timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler Timer.Tick, AddressOf CloseBoxes
        Timer.Start()
        Try
            Action()
        Finally
            Timer.Stop()
            Timer.Dispose()
        End Try
    End Sub

    Private Sub CloseBoxes(sender As Object, e As EventArgs)
        For Each Box As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
            If Box.GetType().Name <> "MessageBoxForm" Then Continue For
            Dim Buttons = Box.Controls.OfType(Of Windows.Forms.Button)().ToList()
            ' A box still being built has no buttons yet: it is answered on a later tick.
            If Not Box.Visible OrElse Buttons.Count = 0 Then Continue For
            Texts.Add(CStr(Box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Box)))
            Dim Yes As Windows.Forms.Button = Buttons.FirstOrDefault(Function(b) b.DialogResult = Windows.Forms.DialogResult.Yes)
            If Yes IsNot Nothing Then Yes.PerformClick() Else Box.Close()
        Next
    End Sub
End Class
