' The SQL Server stand-in (stubs/sqlserver/tdsserver.py) started for one test class on a free
' port of 127.0.0.1 with a new data folder; the registry value Connessione points the parts at it.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO

Public Class SqlStandIn
    Implements IDisposable

    Public Const RegistryKey As String = "HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri"

    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly DataDir As String = NewTempDir()
    Private ReadOnly m_Process As Process

    Public Sub New()
        m_Process = StartListening(Python, """" & Path.Combine(RepoRoot(), "stubs", "sqlserver", "tdsserver.py") & """ " & Port & " """ & DataDir & """", Port)
        SetParameter("Connessione", "Provider=SQLOLEDB;" & ConnectionString)
    End Sub

    ''' <summary>Server and login, ending with ";" (the parts append "Database=name;").</summary>
    Public ReadOnly Property ConnectionString As String
        Get
            Return "Data Source=127.0.0.1," & Port & ";User ID=sa;Password=sa;"
        End Get
    End Property

    ''' <summary>Writes a value under HKLM\Software\TelmeRix\Plus\Parametri (Mono's file registry).</summary>
    Public Shared Sub SetParameter(Name As String, Value As Object)
        Microsoft.Win32.Registry.SetValue(RegistryKey, Name, Value)
        Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\TelmeRix\Plus\Parametri").Flush()
    End Sub

    ''' <summary>Runs SQL text (seeding) in database Db; returns the rows affected.</summary>
    Public Function Execute(Db As String, Sql As String) As Integer
        Using Cn As New SqlConnection(ConnectionString & "Database=" & Db & ";")
            Cn.Open()
            Using Cmd As New SqlCommand(Sql, Cn)
                Return Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>Reads the first result set of SQL text in database Db.</summary>
    Public Function Query(Db As String, Sql As String) As DataTable
        Dim Table As New DataTable()
        Using Cn As New SqlConnection(ConnectionString & "Database=" & Db & ";")
            Cn.Open()
            Using Cmd As New SqlCommand(Sql, Cn), Reader As SqlDataReader = Cmd.ExecuteReader()
                Table.Load(Reader)
            End Using
        End Using
        Return Table
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        StopProcess(m_Process)
    End Sub
End Class
