' Plain stand-in for GoPlusServiceApp.exe, the ERP's helper program that 012 GoPlusService starts
' (MailErroriProgramma) as "001,dbg,Azienda,Utente" in its own folder and waits for.
' Task 001 runs check 09 for the company: the SQL Server (registry value Connessione) answers
' with procedure sp_CheckErrors_Check09, which writes what it finds under the host id the service
' then reads (ZZZZZZZZZZZZ). Exit code 0 when done, 1 on wrong arguments, 2 on errors.
Module GoPlusServiceApp
    Private Const HostId As String = "ZZZZZZZZZZZZ"

    Function Main(Args As String()) As Integer
        Dim Values As String() = String.Join(" ", Args).Split(","c)
        If Values.Length < 4 OrElse Values(0) <> "001" Then
            Console.Error.WriteLine("Uso: GoPlusServiceApp 001,dbg,Azienda,Utente")
            Return 1
        End If
        Try
            Dim Connection As String = ""
            For Each Part As String In CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "Connessione", "")).Split(";"c)
                If Part.Trim <> "" AndAlso Not Part.ToUpper.Contains("PROVIDER") Then Connection &= Part.Trim & ";"
            Next
            Dim NomeDb As String
            Using Cn As New SqlConnection(Connection & "Database=Plus;"), Cmd As New SqlCommand("SELECT NomeDb FROM Aziende WHERE Azienda = @Azienda", Cn)
                Cmd.Parameters.AddWithValue("Azienda", Values(2))
                Cn.Open()
                NomeDb = CStr(Cmd.ExecuteScalar())
            End Using
            Using Cn As New SqlConnection(Connection & "Database=" & NomeDb & ";"), Cmd As New SqlCommand("sp_CheckErrors_Check09", Cn)
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.Parameters.AddWithValue("HostId", HostId)
                Cmd.Parameters.AddWithValue("Utente", Values(3))
                Cn.Open()
                Cmd.ExecuteNonQuery()
            End Using
            If Values(1) = "1" Then Console.WriteLine("Controllo 09 eseguito per " & Values(2))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 2
        End Try
    End Function
End Module
