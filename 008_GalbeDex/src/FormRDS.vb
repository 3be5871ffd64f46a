Public Class FormRDS

    Dim m_TitoloApp As String
    Dim m_Path As String
    Dim m_ScanTime As Integer

    Private WithEvents MainTimer As New Timers.Timer
    Private Sub FormRDS_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        m_TitoloApp = "Applicazione interfaccia Plus - RDS"

        Try

            'Legge i parametri di avvio da registry di Windows
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "RdsPath", Nothing) Is Nothing Then 'Parametro senza valore di default
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "RdsPath", IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TelmeRix", "PlusRDS"))
            End If

            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "RdsScanTime", Nothing) Is Nothing Then 'Parametro senza valore di default
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "RdsScanTime", 3)
            End If

            ' A missing key gives Nothing, which the empty check below also covers.
            m_Path = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "RdsPath", ""), String)
            m_ScanTime = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\Plus\Parametri", "RdsScanTime", 3), Integer)

            If String.IsNullOrEmpty(m_Path) Then

                MsgBox("Percorso scambio dati mail RDS non definito", MsgBoxStyle.Information, m_TitoloApp)

            Else

                'Se la cartella non esiste la crea.
                If Not IO.Directory.Exists(m_Path) Then
                    IO.Directory.CreateDirectory(m_Path)
                End If

                With MainTimer
                    ' The registry value is in seconds. For example, 3 becomes 3000 ms. A value of
                    ' zero or less is rejected by the timer, and the error is reported by the
                    ' handler below.
                    .Interval = m_ScanTime * 1000
                    .Start()
                End With

            End If

        Catch ex As Exception
            MsgBox("Errore applicazione MineTro: " & ex.Message, MsgBoxStyle.Critical, m_TitoloApp)
        End Try

    End Sub

    Private Sub MainTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MainTimer.Elapsed
        ' Stop the timer during the scan so a slow scan cannot start a second, overlapping scan on
        ' another thread. It is restarted below even when an exception ends the scan early.
        MainTimer.Stop()
        Try

            For Each sFile In My.Computer.FileSystem.GetFiles(
                m_Path,
                Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly,
                "*.dat")
                Try

                ' A file still held open by its writer fails the exclusive open, so it is skipped
                ' until a later tick.
                If Not FileInUse(sFile) Then

                    Dim ModuleMail As String = ""
                    Select Case GetMailClient(sFile)
                        Case "OUTLOOK-RDS"
                            ModuleMail = "SendMailSMTP.exe"
                        Case "MAPI-RDS"
                            ModuleMail = "SendMailMAPI.exe"

                            'Aggiungi qui eventuali client di posta gestiti e i relativi moduli

                        Case Else
                            'Se non c'è modulo associato al programma di posta cancella il file.
                            IO.File.Delete(sFile)
                            Continue For
                    End Select

                    'Avvia il modulo associato al programma di posta
                    With New Process
                        With .StartInfo
                            .FileName = ModuleMail
                            .WorkingDirectory = My.Application.Info.DirectoryPath
                            'Il percorso del file deve essere raggruppato al suo interno, e come sopra evitare spazi.
                            .Arguments = sFile.Replace(" ", "%")
                            .CreateNoWindow = True
                            .UseShellExecute = False
                        End With
                        .Start()
                        ' This only releases the process handle and does not wait for the helper.
                        ' The job file is never deleted here, so it is picked up again on each
                        ' tick while it stays in the folder.
                        .Close()
                    End With

                End If

                Catch
                End Try
            Next

        Catch ex As Exception
        End Try
        MainTimer.Start()
    End Sub

    Private Function GetMailClient(FileName As String) As String

        Dim out As String = ""
        Dim startIndex As Integer = 0

        'Lunghezza fissa di 6
        Const DIMSIZE As Short = 6

        'Scorre il file 11 volte 
        'Riga 1: Campo: Dimensione campo
        '2: IdSoftware - Programma di posta
        '3: Oggetto mail
        '4: Corpo del messaggio 
        '5: TOs
        '6: CCs
        '7: BCCs
        '8: Allegati 
        '9: SenderAddress
        '10: ReceiverAddress
        '11: Display name
        Using fs = IO.File.Open(FileName, IO.FileMode.Open, IO.FileAccess.Read)
            For i As Short = 1 To 11 'Aka number of fields
                Dim buffer(DIMSIZE - 1) As Byte
                fs.Seek(startIndex, IO.SeekOrigin.Begin)
                ' Each field is a 6-character ASCII length followed by that many bytes. For
                ' example, "000012" means a 12-byte field.
                startIndex += fs.Read(buffer, 0, DIMSIZE)

                ' A header that is not numeric throws, which skips this file for this tick.
                Dim fieldSize As Integer = Convert.ToInt32(System.Text.Encoding.ASCII.GetString(buffer))

                Dim data As String = ""
                ' A zero length leaves the field empty and reads no data bytes.
                If fieldSize Then
                    ReDim buffer(fieldSize - 1)
                    fs.Seek(startIndex, IO.SeekOrigin.Begin)
                    startIndex += fs.Read(buffer, 0, fieldSize)
                    data = System.Text.Encoding.ASCII.GetString(buffer).Trim
                End If

                ' Only field 2, the mail client id, is returned.
                If i = 2 Then
                    out = data
                End If
            Next
        End Using

        Return out

    End Function

    Private Function FileInUse(FileName As String) As Boolean
        Dim FileNameInUse As Boolean = False
        If IO.File.Exists(FileName) Then
            Try
                Using input As New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
                End Using
            Catch
                FileNameInUse = True
            End Try
        End If
        Return FileNameInUse
    End Function

End Class
