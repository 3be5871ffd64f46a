' Polls two groups of production machines, those listed in MacchineOpeDrv05 and those in
' MacchineOpeDrv06, over FTP and imports their result files into the company database. Each Sync
' method reads its machine table and keeps only machines whose HHMMSS time window contains the
' current time and whose own interval has passed. For each such machine it lists the FTP folder,
' imports each file, archives it under BackupMacOpe, and mails an HTML report of the lots it
' touched. Last-run times are kept on the GoAzienda object, indexed by machine code.
' ImportMacOpeDrv05File turns one key;value file into a call to sp_DocTesLav_Upd05 and records its
' lot for the report.
Imports System.IO
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Net
Imports System.Data.OleDb
Imports System.Threading
Imports System.Web
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Net.Mail

Partial Public Class GoPlusService

    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Runs one polling pass over the machines in MacchineOpeDrv05. Any exception not caught
    ''' inside, including one from a file import, ends the pass for all remaining machines. The
    ''' outer handler logs it once, and machines already handled keep their updated last-run time.
    ''' </summary>
    Private Sub ImportMacOpeDrv05Sync(ByRef Azienda As GoAzienda)
        Try
            Dim MacchinaJTab As String = ""
            Dim FtpServer As String = ""
            Dim FtpUser As String = ""
            Dim FtpPassword As String = ""
            Dim FtpRcvPath As String = ""
            Dim SmtpUser As String = ""
            Dim MailTo As String = ""
            Dim TSyncIni As Integer = 0
            Dim TSyncFin As Integer = 0
            Dim TSyncInt As Integer = 0
            Dim NowDate As DateTime = DateTime.MinValue
            Dim NextDate As DateTime = DateTime.MinValue
            Dim NowTime As Integer = 0
            Dim SQLString As String = ""
            Using ConnectionDb As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)
                ConnectionDb.Open()
                SQLString = ""
                SQLString += "SELECT * "
                SQLString += "FROM MacchineOpeDrv05 "
                ' Rows with blank FTP settings or a zero window bound never reach the loop.
                ' TSyncInt is not filtered, so a NULL there makes the Integer assignment below
                ' throw and ends the pass.
                SQLString += "WHERE FtpServer <> '' "
                SQLString += "AND FtpUser <> '' "
                SQLString += "AND FtpPassword <> '' "
                SQLString += "AND TSyncIni <> 0 "
                SQLString += "AND TSyncFin <> 0 "
                SQLString += "ORDER BY JTab"
                Using DbCmd As New SqlCommand(SQLString, ConnectionDb)
                    DbCmd.CommandType = System.Data.CommandType.Text
                    Dim DbReader As SqlClient.SqlDataReader = DbCmd.ExecuteReader()
                    While DbReader.Read()
                        MacchinaJTab = DbReader("JTab").ToString.Trim
                        FtpServer = DbReader("FtpServer").ToString.Trim
                        FtpUser = DbReader("FtpUser").ToString.Trim
                        FtpPassword = DbReader("FtpPassword").ToString.Trim
                        FtpRcvPath = DbReader("FtpRcvPath").ToString.Trim
                        SmtpUser = DbReader("SmtpUser").ToString.Trim
                        MailTo = DbReader("MailTo").ToString.Trim
                        ' TSyncIni and TSyncFin are times of day packed as HHMMSS integers and
                        ' compared with NowTime below.
                        TSyncIni = DbReader("TSyncIni")
                        TSyncFin = DbReader("TSyncFin")
                        TSyncInt = DbReader("TSyncInt")
                        NowDate = DateTime.Now
                        ' Packs the clock time the same way, so 14:05:30 gives 140530 and plain
                        ' integer comparison orders times of day.
                        NowTime = (NowDate.Hour * 10000) + (NowDate.Minute * 100) _
                                + NowDate.Second
                        ' The window is inclusive at both ends. With TSyncIni 80000 and TSyncFin
                        ' 180000 a machine runs from 08:00:00 to 18:00:00, and at 07:59:59 (75959)
                        ' it is skipped. A window with TSyncIni above TSyncFin, such as one
                        ' crossing midnight, never matches. The zero checks repeat the SQL filter.
                        If (TSyncIni = 0 Or TSyncFin = 0 Or NowTime < TSyncIni Or NowTime > TSyncFin) Then
                            Continue While
                        End If
                        ' The last-run time is kept per machine, and each machine waits its own
                        ' TSyncInt seconds. A machine that has not run yet is due.
                        NextDate = MacOpeDrvLastTime(Azienda.MacchinaOpeDrv05Time, MacchinaJTab).Add(New TimeSpan(0, 0, TSyncInt))
                        ' The interval must be strictly exceeded. With TSyncInt 300 and a last run
                        ' at 10:00:00, the machine is skipped up to and including 10:05:00.
                        If NowDate <= NextDate Then
                            Continue While
                        End If
                        ' The run time is stored before any FTP work, so a machine whose listing
                        ' or import fails still waits a full TSyncInt before the next attempt.
                        Azienda.MacchinaOpeDrv05Time(MacchinaJTab) = NowDate
                        ' Archived files go to DirProgrammi\BackupMacOpe\<JTab>, one folder per
                        ' machine, created on first use.
                        If Not (Directory.Exists(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe"))) Then
                            Directory.CreateDirectory(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe"))
                        End If
                        If Not (Directory.Exists(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe", MacchinaJTab))) Then
                            Directory.CreateDirectory(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe", MacchinaJTab))
                        End If
                        ' Collects one entry per imported file of this machine. It feeds the
                        ' report query once every listed file has been handled.
                        Dim DocDati As New List(Of GoMacOpeDrv05)
                        Dim FtpResponse As FtpWebResponse = Nothing
                        FtpServer = "ftp://" & FtpServer & "/" & FtpRcvPath
                        ' Any failure of the listing, such as a refused login or an unreachable
                        ' host, is swallowed and leaves FtpResponse as Nothing. The machine is
                        ' then skipped with no log entry.
                        Try
                            ' Lists only names matching a fixed pattern ending in "_OUT.CSV". The
                            ' timeout is 3 minutes (180000 ms).
                            Dim ftpRequest As FtpWebRequest = WebRequest.Create(FtpServer & Chr(63) & Chr(63) & Chr(63) & Chr(63) & Chr(63) & Chr(63) & Chr(63) & Chr(63) & "_" & Chr(63) & Chr(63) & Chr(63) & "_OUT.CSV")
                            ftpRequest.UseBinary = True
                            ftpRequest.Timeout = 3 * (60 * 1000)
                            ftpRequest.Method = WebRequestMethods.Ftp.ListDirectory
                            ftpRequest.Credentials = New NetworkCredential(FtpUser, FtpPassword)
                            FtpResponse = ftpRequest.GetResponse
                        Catch ex As Exception
                        End Try
                        If Not (FtpResponse Is Nothing) Then
                            Using responseStream As Stream = FtpResponse.GetResponseStream
                                Using streamReader As StreamReader = New StreamReader(responseStream)
                                    ' Each listing line is one entry name, and the loop ends when
                                    ' ReadLine returns Nothing at the end of the stream.
                                    Dim FTPLine As String = streamReader.ReadLine()
                                    Do While Not (FTPLine Is Nothing)
                                        ' The import proceeds only when DownloadFtpFile returns
                                        ' False. The file is then read from the temp folder under
                                        ' the entry's file name, with any folder part dropped by
                                        ' GetFileName, while FTPLine itself goes unchanged to the
                                        ' FTP helpers.
                                        If DownloadFtpFile(FtpServer, FtpUser, FtpPassword, FTPLine) = False Then
                                            Dim TmpFile As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetFileName(FTPLine))
                                            Dim NewFile As String = IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe", MacchinaJTab, IO.Path.GetFileName(FTPLine))
                                            ' ImportMacOpeDrv05File calls the stored procedure
                                            ' whatever it returns; the result only decides
                                            ' archiving and remote deletion here. On False, the
                                            ' temp copy and the remote file both stay, so the file
                                            ' is listed and imported again on the next due run.
                                            If ImportMacOpeDrv05File(Azienda, MacchinaJTab, TmpFile, DocDati) = True Then
                                                ' File.Copy without overwrite throws when the target
                                                ' exists, so an older archive of the same name is
                                                ' deleted first and replaced.
                                                If (IO.File.Exists(NewFile)) Then
                                                    IO.File.Delete(NewFile)
                                                End If
                                                IO.File.Copy(TmpFile, NewFile)
                                                IO.File.Delete(TmpFile)
                                                ' The remote file is only touched after the local
                                                ' archive copy exists and the temp copy is gone.
                                                If DeleteFtpFile(FtpServer, FtpUser, FtpPassword, FTPLine) = True Then
                                                    EventLog.WriteEntry("ImportMacOpeDrv05Sync (" & Azienda.NomeDb & ") - Errore DeleteFtpFile")
                                                End If
                                            End If
                                        End If
                                        FTPLine = streamReader.ReadLine()
                                    Loop
                                End Using
                            End Using
                        End If
                        ' A report is built only when at least one file was imported for this
                        ' machine in this pass.
                        If DocDati.Count <> 0 Then
                            SQLString = ""
                            SQLString += "SELECT DocTesLav.* "
                            SQLString += "FROM   DocTesLav "
                            ' Adds one condition per imported file: "WHERE (" the first time and
                            ' "OR " afterwards. With lots A1 and B2 on machine M1 the filter reads
                            ' WHERE ((JMacOpe = 'M1' AND YLotto = 'A1') OR (JMacOpe = 'M1' AND
                            ' YLotto = 'B2') ) before ORDER BY. Quotes are doubled so values stay
                            ' inside their SQL literals, and a repeated lot only repeats a
                            ' condition.
                            For Each DocDatiRow As GoMacOpeDrv05 In DocDati
                                SQLString += IIf(SQLString.Contains("WHERE ("), "OR ", "WHERE (")
                                SQLString += "(DocTesLav.JMacOpe = '" & Replace(MacchinaJTab, "'", "''") & "' AND DocTesLav.YLotto = '" & Replace(DocDatiRow.YLotto, "'", "''") & "') "
                            Next
                            SQLString += ") "
                            SQLString += "ORDER BY DocTesLav.YLotto"
                            Dim Subject As String = "Report importazione dati da GEMATA"
                            Dim ReportHtml As New GoMailReport.GoMailReport
                            ' The report runs against Azienda.ConnectionString and NomeDb, not the
                            ' ConnectionStringAzienda used for the machine table and the import.
                            ReportHtml.ConnectionString = Azienda.ConnectionString
                            ReportHtml.DataBaseName = Azienda.NomeDb
                            ReportHtml.Title = Subject
                            ReportHtml.Message = Subject
                            ReportHtml.TableTitleBackColor = "#228b22"
                            ReportHtml.TableTitleForeColor = "#ffffff"
                            ReportHtml.TableWidth = "1200px"
                            ' The widths 20+10+10+10+10+40 fill the 1200px table. The integer
                            ' dates and times written by the import are shown through VarDate and
                            ' VarTimeLong columns.
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("YLotto", "Lotto", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("DInizio", "Data inizio", "10%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("TInizio", "Ora inizio", "10%", GoMailReport.GoMailReportColumn.eVarType.VarTimeLong, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("DFine", "Data fine", "10%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("TFine", "Ora fine", "10%", GoMailReport.GoMailReportColumn.eVarType.VarTimeLong, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesStato", "Stato", "40%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.Query = SQLString
                            ReportHtml.ReportHtmlExecuteQuery()
                            ' Mail goes from SmtpUser to MailTo only when the query found at least
                            ' one DocTesLav row, with the report HTML as the body.
                            If ReportHtml.QueryHtmlRowsCount <> 0 Then
                                MailSend(Azienda, SmtpUser, "", MailTo, "", "", Subject, ReportHtml.HtmlText, "", "", 0)
                            End If
                        End If
                    End While
                    DbReader.Close()
                End Using
            End Using
        Catch ex As Exception
            ' Only the exception message and database name are logged, not the machine being
            ' processed.
            EventLog.WriteEntry("ImportMacOpeDrv05Sync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Parses one result file of key;value lines, writes its values to DocTesLav through
    ''' sp_DocTesLav_Upd05, and appends its lot (G_P101) to DocDati, which collects all files of one
    ''' machine's pass. It returns True if any line had exactly two fields, even an unknown key.
    ''' Exceptions are not caught here and reach the caller's handler.
    ''' </summary>
    Private Function ImportMacOpeDrv05File(ByRef Azienda As GoAzienda, ByVal JMacOpe As String, ByVal NomeFile As String, ByRef DocDati As List(Of GoMacOpeDrv05)) As Boolean
        Dim Elaborato As Boolean = False
        Dim RowNum As Integer = 0
        Dim CultureUS As New CultureInfo("en-US")
        Dim G_P101 As String = ""
        Dim G_P118 As String = ""
        Dim G_P119 As String = ""
        Dim M_P101 As String = ""
        Dim M_P102 As String = ""
        Dim M_P103 As String = ""
        Dim M_P104 As String = ""
        Dim M_P105 As String = ""
        Dim M_P106 As String = ""
        Dim M_P107 As String = ""
        Dim M_P108 As String = ""
        Dim M_P109 As String = ""
        Dim M_P110 As String = ""
        Dim M_P111 As String = ""
        Dim StreamReader As New StreamReader(NomeFile)
        Do While StreamReader.EndOfStream = False
            RowNum += 1
            ' Splits on ";" only, so a line with more or fewer fields, such as one whose value
            ' contains ";", is ignored. Keys are trimmed and upper-cased, so "g_p101 " matches,
            ' and a repeated key keeps its last value.
            Dim DatiRows() As String = StreamReader.ReadLine().Split(";")
            If DatiRows.Length = 2 Then
                Elaborato = True
                Select Case DatiRows(0).Trim.ToUpper
                    Case "G_P101" : G_P101 = DatiRows(1).Trim : Continue Do
                    Case "G_P118" : G_P118 = DatiRows(1).Trim : Continue Do
                    Case "G_P119" : G_P119 = DatiRows(1).Trim : Continue Do
                    Case "M_P101" : M_P101 = DatiRows(1).Trim : Continue Do
                    Case "M_P102" : M_P102 = DatiRows(1).Trim : Continue Do
                    Case "M_P103" : M_P103 = DatiRows(1).Trim : Continue Do
                    Case "M_P104" : M_P104 = DatiRows(1).Trim : Continue Do
                    Case "M_P105" : M_P105 = DatiRows(1).Trim : Continue Do
                    Case "M_P106" : M_P106 = DatiRows(1).Trim : Continue Do
                    Case "M_P107" : M_P107 = DatiRows(1).Trim : Continue Do
                    Case "M_P108" : M_P108 = DatiRows(1).Trim : Continue Do
                    Case "M_P109" : M_P109 = DatiRows(1).Trim : Continue Do
                    Case "M_P110" : M_P110 = DatiRows(1).Trim : Continue Do
                    Case "M_P111" : M_P111 = DatiRows(1).Trim : Continue Do
                End Select
            End If
        Loop
        StreamReader.Close()
        Dim DInizio As Integer = 0
        Dim TInizio As Integer = 0
        Dim DFine As Integer = 0
        Dim TFine As Integer = 0
        ' G_P118 is read by position: day at 0, month at 3, year at 6, hour at 11, minute at 14
        ' and second at 17. The separators are not checked. The date becomes year*10000 +
        ' month*100 + day and the time hour*10000 + minute*100 + second, so 14:05:30 gives 140530.
        ' Any other length leaves both at 0, and non-digits in the number positions make
        ' Convert.ToInt32 throw.
        If G_P118.Length = 19 Then
            DInizio = (Convert.ToInt32(G_P118.Substring(6, 4)) * 10000) + (Convert.ToInt32(G_P118.Substring(3, 2)) * 100) + Convert.ToInt32(G_P118.Substring(0, 2))
            TInizio = (Convert.ToInt32(G_P118.Substring(11, 2)) * 10000) + (Convert.ToInt32(G_P118.Substring(14, 2)) * 100) + Convert.ToInt32(G_P118.Substring(17, 2))
        End If
        ' Same layout and rules for the end stamp G_P119.
        If G_P119.Length = 19 Then
            DFine = (Convert.ToInt32(G_P119.Substring(6, 4)) * 10000) + (Convert.ToInt32(G_P119.Substring(3, 2)) * 100) + Convert.ToInt32(G_P119.Substring(0, 2))
            TFine = (Convert.ToInt32(G_P119.Substring(11, 2)) * 10000) + (Convert.ToInt32(G_P119.Substring(14, 2)) * 100) + Convert.ToInt32(G_P119.Substring(17, 2))
        End If
        ' Recorded before the database call and whatever Elaborato is, so a file without a G_P101
        ' line adds an empty lot.
        DocDati.Add(New GoMacOpeDrv05(G_P101))
        ' Opens its own connection, since the caller's connection still has an open reader and
        ' cannot run another command unless multiple active result sets are enabled.
        Using ConnectionDb As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)
            ConnectionDb.Open()
            Using DbCmd As New SqlCommand("sp_DocTesLav_Upd05", ConnectionDb)
                DbCmd.CommandType = System.Data.CommandType.StoredProcedure
                DbCmd.CommandTimeout = Azienda.CommandTimeout
                With DbCmd
                    ' The declared sizes are VarChar(4) for JMacOpe, 30 for YLotto, 50 for
                    ' DesStato and 3 for MP101.
                    .Parameters.Add("JMacOpe", System.Data.SqlDbType.VarChar, 4) : .Parameters("JMacOpe").Direction = System.Data.ParameterDirection.Input : .Parameters("JMacOpe").Value = JMacOpe
                    .Parameters.Add("YLotto", System.Data.SqlDbType.VarChar, 30) : .Parameters("YLotto").Direction = System.Data.ParameterDirection.Input : .Parameters("YLotto").Value = G_P101
                    .Parameters.Add("DInizio", System.Data.SqlDbType.Int) : .Parameters("DInizio").Direction = System.Data.ParameterDirection.Input : .Parameters("DInizio").Value = DInizio
                    .Parameters.Add("TInizio", System.Data.SqlDbType.Int) : .Parameters("TInizio").Direction = System.Data.ParameterDirection.Input : .Parameters("TInizio").Value = TInizio
                    .Parameters.Add("DFine", System.Data.SqlDbType.Int) : .Parameters("DFine").Direction = System.Data.ParameterDirection.Input : .Parameters("DFine").Value = DFine
                    .Parameters.Add("TFine", System.Data.SqlDbType.Int) : .Parameters("TFine").Direction = System.Data.ParameterDirection.Input : .Parameters("TFine").Value = TFine
                    ' Every import writes the same fixed status text.
                    .Parameters.Add("DesStato", System.Data.SqlDbType.VarChar, 50) : .Parameters("DesStato").Direction = System.Data.ParameterDirection.Input : .Parameters("DesStato").Value = "DATI RICEVUTI DALLLA MACCHINA"
                    .Parameters.Add("MP101", System.Data.SqlDbType.VarChar, 3) : .Parameters("MP101").Direction = System.Data.ParameterDirection.Input : .Parameters("MP101").Value = M_P101
                    ' The numeric keys are parsed with en-US rules, so "." is the decimal
                    ' separator. A missing or blank key counts as 0. Precision 9 and scale 4 allow
                    ' at most 5 integer digits, e.g. 12345.6789.
                    .Parameters.Add("MP102", System.Data.SqlDbType.Decimal) : .Parameters("MP102").Direction = System.Data.ParameterDirection.Input : .Parameters("MP102").Precision = 9 : .Parameters("MP102").Scale = 4 : .Parameters("MP102").Value = Convert.ToDecimal(ZeroSeVuoto(M_P102), CultureUS)
                    .Parameters.Add("MP103", System.Data.SqlDbType.Decimal) : .Parameters("MP103").Direction = System.Data.ParameterDirection.Input : .Parameters("MP103").Precision = 9 : .Parameters("MP103").Scale = 4 : .Parameters("MP103").Value = Convert.ToDecimal(ZeroSeVuoto(M_P103), CultureUS)
                    .Parameters.Add("MP104", System.Data.SqlDbType.Decimal) : .Parameters("MP104").Direction = System.Data.ParameterDirection.Input : .Parameters("MP104").Precision = 9 : .Parameters("MP104").Scale = 4 : .Parameters("MP104").Value = Convert.ToDecimal(ZeroSeVuoto(M_P104), CultureUS)
                    .Parameters.Add("MP105", System.Data.SqlDbType.Decimal) : .Parameters("MP105").Direction = System.Data.ParameterDirection.Input : .Parameters("MP105").Precision = 9 : .Parameters("MP105").Scale = 4 : .Parameters("MP105").Value = Convert.ToDecimal(ZeroSeVuoto(M_P105), CultureUS)
                    .Parameters.Add("MP106", System.Data.SqlDbType.Decimal) : .Parameters("MP106").Direction = System.Data.ParameterDirection.Input : .Parameters("MP106").Precision = 9 : .Parameters("MP106").Scale = 4 : .Parameters("MP106").Value = Convert.ToDecimal(ZeroSeVuoto(M_P106), CultureUS)
                    .Parameters.Add("MP107", System.Data.SqlDbType.Decimal) : .Parameters("MP107").Direction = System.Data.ParameterDirection.Input : .Parameters("MP107").Precision = 9 : .Parameters("MP107").Scale = 4 : .Parameters("MP107").Value = Convert.ToDecimal(ZeroSeVuoto(M_P107), CultureUS)
                    .Parameters.Add("MP108", System.Data.SqlDbType.Decimal) : .Parameters("MP108").Direction = System.Data.ParameterDirection.Input : .Parameters("MP108").Precision = 9 : .Parameters("MP108").Scale = 4 : .Parameters("MP108").Value = Convert.ToDecimal(ZeroSeVuoto(M_P108), CultureUS)
                    .Parameters.Add("MP109", System.Data.SqlDbType.VarChar, 4) : .Parameters("MP109").Direction = System.Data.ParameterDirection.Input : .Parameters("MP109").Value = M_P109
                    ' MP110 and MP111 are parsed as decimals but sent as SmallInt, so their values
                    ' must fit -32768 to 32767.
                    .Parameters.Add("MP110", System.Data.SqlDbType.SmallInt) : .Parameters("MP110").Direction = System.Data.ParameterDirection.Input : .Parameters("MP110").Value = Convert.ToDecimal(ZeroSeVuoto(M_P110), CultureUS)
                    .Parameters.Add("MP111", System.Data.SqlDbType.SmallInt) : .Parameters("MP111").Direction = System.Data.ParameterDirection.Input : .Parameters("MP111").Value = Convert.ToDecimal(ZeroSeVuoto(M_P111), CultureUS)
                    ' A failure here or in any conversion above throws out of this function, past
                    ' the caller's archive and delete steps, and ends the whole pass.
                    .ExecuteNonQuery()
                End With
            End Using
        End Using
        Return Elaborato
    End Function

    ''' <summary>
    ''' The value of a numeric key of a machine's result file, "0" when the key is missing or left
    ''' blank, as a date of another length gives 0.
    ''' </summary>
    Private Shared Function ZeroSeVuoto(Valore As String) As String
        ' Blank values already arrive as "" because the caller trims them. In Visual Basic a
        ' Nothing string also equals "", so Nothing gives "0" too.
        Return If(Valore = "", "0", Valore)
    End Function

    ''' <summary>
    ''' Same flow as ImportMacOpeDrv05Sync, driven by MacchineOpeDrv06 and its own
    ''' last-run times. The two flows therefore throttle independently of each other.
    ''' </summary>
    Private Sub ImportMacOpeDrv06Sync(ByRef Azienda As GoAzienda)
        ' Mirrors ImportMacOpeDrv05Sync step for step. It differs only in the MacchineOpeDrv06
        ' table, the MacchinaOpeDrv06Time store, the GoMacOpeDrv06 entries filled by
        ' ImportMacOpeDrv06File, and the mail subject.
        Try
            Dim MacchinaJTab As String = ""
            Dim FtpServer As String = ""
            Dim FtpUser As String = ""
            Dim FtpPassword As String = ""
            Dim FtpRcvPath As String = ""
            Dim SmtpUser As String = ""
            Dim MailTo As String = ""
            Dim TSyncIni As Integer = 0
            Dim TSyncFin As Integer = 0
            Dim TSyncInt As Integer = 0
            Dim NowDate As DateTime = DateTime.MinValue
            Dim NextDate As DateTime = DateTime.MinValue
            Dim NowTime As Integer = 0
            Dim SQLString As String = ""
            Using ConnectionDb As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)
                ' Like the Drv05 flow, the reader keeps this connection busy for the whole loop,
                ' so any import must use a connection of its own.
                ConnectionDb.Open()
                SQLString = ""
                SQLString += "SELECT * "
                SQLString += "FROM MacchineOpeDrv06 "
                SQLString += "WHERE FtpServer <> '' "
                SQLString += "AND FtpUser <> '' "
                SQLString += "AND FtpPassword <> '' "
                SQLString += "AND TSyncIni <> 0 "
                SQLString += "AND TSyncFin <> 0 "
                SQLString += "ORDER BY JTab"
                Using DbCmd As New SqlCommand(SQLString, ConnectionDb)
                    DbCmd.CommandType = System.Data.CommandType.Text
                    Dim DbReader As SqlClient.SqlDataReader = DbCmd.ExecuteReader()
                    While DbReader.Read()
                        MacchinaJTab = DbReader("JTab").ToString.Trim
                        FtpServer = DbReader("FtpServer").ToString.Trim
                        FtpUser = DbReader("FtpUser").ToString.Trim
                        FtpPassword = DbReader("FtpPassword").ToString.Trim
                        FtpRcvPath = DbReader("FtpRcvPath").ToString.Trim
                        SmtpUser = DbReader("SmtpUser").ToString.Trim
                        MailTo = DbReader("MailTo").ToString.Trim
                        TSyncIni = DbReader("TSyncIni")
                        TSyncFin = DbReader("TSyncFin")
                        TSyncInt = DbReader("TSyncInt")
                        NowDate = DateTime.Now
                        NowTime = (NowDate.Hour * 10000) + (NowDate.Minute * 100) _
                                + NowDate.Second
                        ' Same inclusive HHMMSS window: TSyncIni 60000 and TSyncFin 220000 allow
                        ' runs from 06:00:00 to 22:00:00 only.
                        If (TSyncIni = 0 Or TSyncFin = 0 Or NowTime < TSyncIni Or NowTime > TSyncFin) Then
                            Continue While
                        End If
                        ' The last-run time is kept per machine, so machines in MacchineOpeDrv06
                        ' do not wait on each other's runs.
                        NextDate = MacOpeDrvLastTime(Azienda.MacchinaOpeDrv06Time, MacchinaJTab).Add(New TimeSpan(0, 0, TSyncInt))
                        ' Due strictly after the last run plus TSyncInt seconds.
                        If NowDate <= NextDate Then
                            Continue While
                        End If
                        ' Stored before the FTP work, so a failed listing still waits the full
                        ' interval.
                        Azienda.MacchinaOpeDrv06Time(MacchinaJTab) = NowDate
                        If Not (Directory.Exists(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe"))) Then
                            Directory.CreateDirectory(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe"))
                        End If
                        ' Shares BackupMacOpe with the Drv05 flow, so a machine code present in
                        ' both tables archives into the same subfolder.
                        If Not (Directory.Exists(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe", MacchinaJTab))) Then
                            Directory.CreateDirectory(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe", MacchinaJTab))
                        End If
                        Dim DocDati As New List(Of GoMacOpeDrv06)
                        Dim FtpResponse As FtpWebResponse = Nothing
                        ' Same URL rule: FtpRcvPath must be empty or end with "/" for the pattern
                        ' to land inside the folder.
                        FtpServer = "ftp://" & FtpServer & "/" & FtpRcvPath
                        Try
                            ' Same listing pattern and 3-minute timeout. Listing failures are
                            ' swallowed by the empty Catch and skip the machine.
                            Dim ftpRequest As FtpWebRequest = WebRequest.Create(FtpServer & Chr(63) & Chr(63) & Chr(63) & Chr(63) & Chr(63) & Chr(63) & Chr(63) & Chr(63) & "_" & Chr(63) & Chr(63) & Chr(63) & "_OUT.CSV")
                            ftpRequest.UseBinary = True
                            ftpRequest.Timeout = 3 * (60 * 1000)
                            ftpRequest.Method = WebRequestMethods.Ftp.ListDirectory
                            ftpRequest.Credentials = New NetworkCredential(FtpUser, FtpPassword)
                            FtpResponse = ftpRequest.GetResponse
                        Catch ex As Exception
                        End Try
                        If Not (FtpResponse Is Nothing) Then
                            Using responseStream As Stream = FtpResponse.GetResponseStream
                                Using streamReader As StreamReader = New StreamReader(responseStream)
                                    Dim FTPLine As String = streamReader.ReadLine()
                                    Do While Not (FTPLine Is Nothing)
                                        If DownloadFtpFile(FtpServer, FtpUser, FtpPassword, FTPLine) = False Then
                                            Dim TmpFile As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetFileName(FTPLine))
                                            Dim NewFile As String = IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe", MacchinaJTab, IO.Path.GetFileName(FTPLine))
                                            ' The import's result decides archiving and remote
                                            ' deletion. False leaves the temp and remote copies
                                            ' for the next due run.
                                            If ImportMacOpeDrv06File(Azienda, MacchinaJTab, TmpFile, DocDati) = True Then
                                                ' Replaces an older archive of the same name, since
                                                ' File.Copy without overwrite would throw.
                                                If (IO.File.Exists(NewFile)) Then
                                                    IO.File.Delete(NewFile)
                                                End If
                                                IO.File.Copy(TmpFile, NewFile)
                                                IO.File.Delete(TmpFile)
                                                If DeleteFtpFile(FtpServer, FtpUser, FtpPassword, FTPLine) = True Then
                                                    EventLog.WriteEntry("ImportMacOpeDrv06Sync (" & Azienda.NomeDb & ") - Errore DeleteFtpFile")
                                                End If
                                            End If
                                        End If
                                        FTPLine = streamReader.ReadLine()
                                    Loop
                                End Using
                            End Using
                        End If
                        If DocDati.Count <> 0 Then
                            SQLString = ""
                            SQLString += "SELECT DocTesLav.* "
                            SQLString += "FROM   DocTesLav "
                            ' Same OR-ed lot filter on DocTesLav, restricted to this machine's
                            ' code, with quotes doubled.
                            For Each DocDatiRow As GoMacOpeDrv06 In DocDati
                                SQLString += IIf(SQLString.Contains("WHERE ("), "OR ", "WHERE (")
                                SQLString += "(DocTesLav.JMacOpe = '" & Replace(MacchinaJTab, "'", "''") & "' AND DocTesLav.YLotto = '" & Replace(DocDatiRow.YLotto, "'", "''") & "') "
                            Next
                            SQLString += ") "
                            SQLString += "ORDER BY DocTesLav.YLotto"
                            ' Only this subject differs from the Drv05 report layout.
                            Dim Subject As String = "Report importazione dati da GEMATA FORNO"
                            Dim ReportHtml As New GoMailReport.GoMailReport
                            ReportHtml.ConnectionString = Azienda.ConnectionString
                            ReportHtml.DataBaseName = Azienda.NomeDb
                            ReportHtml.Title = Subject
                            ReportHtml.Message = Subject
                            ReportHtml.TableTitleBackColor = "#228b22"
                            ReportHtml.TableTitleForeColor = "#ffffff"
                            ReportHtml.TableWidth = "1200px"
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("YLotto", "Lotto", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("DInizio", "Data inizio", "10%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("TInizio", "Ora inizio", "10%", GoMailReport.GoMailReportColumn.eVarType.VarTimeLong, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("DFine", "Data fine", "10%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("TFine", "Ora fine", "10%", GoMailReport.GoMailReportColumn.eVarType.VarTimeLong, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesStato", "Stato", "40%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                            ReportHtml.Query = SQLString
                            ReportHtml.ReportHtmlExecuteQuery()
                            ' Mail is sent only when the report query returns rows.
                            If ReportHtml.QueryHtmlRowsCount <> 0 Then
                                MailSend(Azienda, SmtpUser, "", MailTo, "", "", Subject, ReportHtml.HtmlText, "", "", 0)
                            End If
                        End If
                    End While
                    DbReader.Close()
                End Using
            End Using
        Catch ex As Exception
            ' One log entry per failed pass, naming the database only.
            EventLog.WriteEntry("ImportMacOpeDrv06Sync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

End Class
