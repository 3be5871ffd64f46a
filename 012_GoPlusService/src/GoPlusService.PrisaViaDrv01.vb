' Imports external data into a company database through stored procedures and mails HTML reports
' of what came in. ImportDdtStef reads a fixed-width text file and posts each line to
' sp_Doc_StefDdt_Ins, collecting the document ids it returns into dictionaries the caller owns.
' ImportProduzionePrisaViaSync loads XML files from a configured folder into sp_GuQM_Ins and mails
' the rows the procedure reports as new. ImportMacOpeDrv01Sync visits each FTP-configured machine,
' downloads and processes its CSV files, backs them up and then mails the matching production
' phases. Both sync routines run only inside an HHMMSS time window and after a minimum interval,
' tracked in ProdGuTime and MacchinaOpeDrv01Time on the GoAzienda instance, so that state lasts
' only as long as the caller keeps the instance.
Imports System.IO
Imports System.Xml
Imports GoMailReport
Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Last sync time of machine JTab in one of the company's per-machine times; Date.MinValue
    ''' for a machine not synced yet, so it is due.
    ''' </summary>
    Private Function MacOpeDrvLastTime(ByVal Times As Dictionary(Of String, Date), ByVal JTab As String) As Date
        ' ContainsKey is tested first because reading a missing key through the Dictionary indexer
        ' throws KeyNotFoundException.
        If Times.ContainsKey(JTab) Then Return Times(JTab)
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Treats each line of NomeFile as one fixed-width record and sends it to sp_Doc_StefDdt_Ins on
    ''' its own connection. No transaction spans the file, so an exception on a later line leaves
    ''' earlier lines already sent. Nothing here catches exceptions, so a short line (under 169
    ''' characters) or a non-numeric field stops the import and reaches the caller. DocDdt and
    ''' DocOrd gain each returned non-zero id once, keyed by its string form, so the caller can
    ''' treat every touched document a single time.
    ''' </summary>
    Private Sub ImportDdtStef(ByRef Azienda As GoAzienda, NomeFile As String, ByRef DocDdt As Dictionary(Of String, Integer), ByRef DocOrd As Dictionary(Of String, Integer))
        Dim StrIn As String = ""

        Dim DocId As Integer = 0
        Dim DocRifId As Integer = 0

        Dim YDdt As String = ""
        Dim DDdt As Integer = 0
        Dim AnnoOrd As Int16 = 0
        Dim YDocOrd As Integer = 0
        Dim RigaOrd As Int16 = 0
        ' Stays "C" for every record; no field of the line changes it.
        Dim TpConto As String = "C"
        Dim JConto As Integer = 0
        Dim JRecapito As Integer = 0
        Dim Ca As String = ""
        Dim Um As String = ""
        Dim Qt As Decimal = 0
        Dim YLotto As String = ""
        Dim DScadenza As Integer = 0

        Dim CultureEnUS As New Globalization.CultureInfo("en-US")

        Using StrReader As System.IO.StreamReader = New System.IO.StreamReader(NomeFile)
        Do While (StrReader.EndOfStream = False)
            StrIn = StrReader.ReadLine
            ' Reset on every line so that a blank account or address field sends 0 rather than the
            ' previous line's value.
            JConto = 0
            JRecapito = 0
            ' Offsets are zero-based: the document number takes 15 characters from 29, and its
            ' date takes 8 digits from 44.
            YDdt = StrIn.Substring(29, 15).Trim
            DDdt = Convert.ToInt32(StrIn.Substring(44, 8))
            ' A blank field becomes 0; a field that is not blank but not numeric makes Convert
            ' throw FormatException.
            If StrIn.Substring(67, 5).Trim <> "" Then
                JConto = Convert.ToInt32(StrIn.Substring(67, 5).Trim)
            End If
            If StrIn.Substring(57, 5).Trim <> "" Then
                JRecapito = Convert.ToInt32(StrIn.Substring(57, 5).Trim)
            End If
            ' The order reference is read out of position order: year at 91 (4 chars), number at
            ' 82 (9 chars), row at 99 (3 chars).
            AnnoOrd = Convert.ToInt16(StrIn.Substring(91, 4))
            YDocOrd = Convert.ToInt32(StrIn.Substring(82, 9).Trim)
            RigaOrd = Convert.ToInt16(StrIn.Substring(99, 3))
            Ca = StrIn.Substring(102, 15).Trim
            Um = StrIn.Substring(117, 3).Trim
            ' The quantity has no separator in the file: 7 integer digits at 120 and 2 decimals at
            ' 127. A dot is inserted and parsed with en-US culture, so it reads the same on any
            ' server culture. For example, "0000012" and "50" become "0000012.50", which is 12.5.
            Qt = Convert.ToDecimal(StrIn.Substring(120, 7) & "." & StrIn.Substring(127, 2), CultureEnUS)
            ' The lot field runs from 149 for 20 characters, so a full record needs at least 169
            ' characters. The expiry field sits before it, at 141.
            YLotto = StrIn.Substring(149, 20).Trim
            DScadenza = Convert.ToInt32(StrIn.Substring(141, 8))

            ' A connection is opened and closed for every record rather than once for the file.
            Using SqlConnect As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)
                SqlConnect.Open()
                Using SqlCommand As New SqlClient.SqlCommand("sp_Doc_StefDdt_Ins", SqlConnect)
                    SqlCommand.CommandType = CommandType.StoredProcedure
                    SqlCommand.CommandTimeout = Azienda.CommandTimeout
                    With SqlCommand
                        .Parameters.Add("YDdt", SqlDbType.VarChar, 30)
                        .Parameters("YDdt").Direction = ParameterDirection.Input
                        .Parameters("YDdt").Value = YDdt
                        .Parameters.Add("DDdt", SqlDbType.Int)
                        .Parameters("DDdt").Direction = ParameterDirection.Input
                        .Parameters("DDdt").Value = DDdt
                        .Parameters.Add("AnnoOrd", SqlDbType.SmallInt)
                        .Parameters("AnnoOrd").Direction = ParameterDirection.Input
                        .Parameters("AnnoOrd").Value = AnnoOrd
                        .Parameters.Add("YDocOrd", SqlDbType.Int)
                        .Parameters("YDocOrd").Direction = ParameterDirection.Input
                        .Parameters("YDocOrd").Value = YDocOrd
                        .Parameters.Add("RigaOrd", SqlDbType.SmallInt)
                        .Parameters("RigaOrd").Direction = ParameterDirection.Input
                        .Parameters("RigaOrd").Value = RigaOrd
                        .Parameters.Add("TpConto", SqlDbType.Char, 1)
                        .Parameters("TpConto").Direction = ParameterDirection.Input
                        .Parameters("TpConto").Value = TpConto
                        .Parameters.Add("JConto", SqlDbType.Int)
                        .Parameters("JConto").Direction = ParameterDirection.Input
                        .Parameters("JConto").Value = JConto
                        .Parameters.Add("JRecapito", SqlDbType.Int)
                        .Parameters("JRecapito").Direction = ParameterDirection.Input
                        .Parameters("JRecapito").Value = JRecapito
                        .Parameters.Add("Ca", SqlDbType.VarChar, 24)
                        .Parameters("Ca").Direction = ParameterDirection.Input
                        .Parameters("Ca").Value = Ca
                        .Parameters.Add("Um", SqlDbType.VarChar, 3)
                        .Parameters("Um").Direction = ParameterDirection.Input
                        .Parameters("Um").Value = Um
                        .Parameters.Add("Qt", SqlDbType.Decimal)
                        .Parameters("Qt").Direction = ParameterDirection.Input
                        ' Precision 18 and scale 5 hold the two-decimal quantity from the file
                        ' without rounding.
                        .Parameters("Qt").Precision = 18
                        .Parameters("Qt").Scale = 5
                        .Parameters("Qt").Value = Qt
                        .Parameters.Add("YLotto", SqlDbType.VarChar, 30)
                        .Parameters("YLotto").Direction = ParameterDirection.Input
                        .Parameters("YLotto").Value = YLotto
                        .Parameters.Add("DScadenza", SqlDbType.Int)
                        .Parameters("DScadenza").Direction = ParameterDirection.Input
                        .Parameters("DScadenza").Value = DScadenza
                        .Parameters.Add("DocId", SqlDbType.Int)
                        .Parameters("DocId").Direction = ParameterDirection.Output
                        .Parameters.Add("DocRifId", SqlDbType.Int)
                        .Parameters("DocRifId").Direction = ParameterDirection.Output
                        .ExecuteNonQuery()

                        ' Read only after ExecuteNonQuery, once the procedure has filled the
                        ' output parameters. CType cannot turn a NULL output into an Integer, so
                        ' the procedure has to set both.
                        DocId = CType(.Parameters("DocId").Value, Integer)
                        DocRifId = CType(.Parameters("DocRifId").Value, Integer)
                    End With
                End Using

            End Using

            ' Zero means the procedure returned no document. The ContainsKey test keeps an id once
            ' even when many lines point to the same document.
            If DocId <> 0 And DocDdt.ContainsKey(DocId.ToString) = False Then
                DocDdt.Add(DocId.ToString, DocId)
            End If
            If DocRifId <> 0 And DocOrd.ContainsKey(DocRifId.ToString) = False Then
                DocOrd.Add(DocRifId.ToString, DocRifId)
            End If

        Loop
        StrReader.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Imports work records from XML files in the folder named by the company parameters, but only
    ''' inside the configured time window and at most once per TImportInt seconds. Files stay in the
    ''' folder after reading, so later runs read them again. Only rows that sp_GuQM_Ins flags as
    ''' Inserted go into the mailed report. Any exception ends the run for this company and is
    ''' written to the event log.
    ''' </summary>
    Private Sub ImportProduzionePrisaViaSync(ByRef Azienda As GoAzienda)
        Try

            Dim PathImport As String = ""
            Dim TImportIni As Integer = 0
            Dim TImportFin As Integer = 0
            Dim TImportInt As Integer = 0

            Dim MailSmtpUser As String = ""
            Dim MailTo As String = ""


            Using SqlClientConn As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)
                SqlClientConn.Open()

                ' Only the first row of sp_ParamPgu_Key is used. If there is no row, PathImport
                ' stays empty and the method returns at the next check.
                Using SqlClientCmd As New SqlClient.SqlCommand("sp_ParamPgu_Key", SqlClientConn)
                    SqlClientCmd.CommandType = CommandType.StoredProcedure
                    Dim SqlClientRd As SqlClient.SqlDataReader = SqlClientCmd.ExecuteReader
                    If SqlClientRd.Read = True Then
                        PathImport = SqlClientRd("PathImport").ToString.Trim
                        TImportIni = CType(SqlClientRd("TImportIni"), Integer)
                        TImportFin = CType(SqlClientRd("TImportFin"), Integer)
                        TImportInt = CType(SqlClientRd("TImportInt"), Integer)
                        MailSmtpUser = SqlClientRd("MailSmtpUser").ToString.Trim
                        MailTo = SqlClientRd("MailTo").ToString.Trim
                    End If
                    SqlClientRd.Close()
                End Using
            End Using

            ' With no import folder set, or a folder that does not exist, the method does nothing
            ' and ProdGuTime is left unchanged.
            If String.IsNullOrEmpty(PathImport) Then
                Exit Sub
            End If
            If Directory.Exists(PathImport) = False Then
                Exit Sub
            End If

            Dim TimeNow As System.DateTime = System.DateTime.Now
            ' The clock becomes an HHMMSS integer: 14:05:30 gives 140530, the same format as
            ' TImportIni and TImportFin. A zero bound disables the import. A window whose start is
            ' later than its end is never entered.
            Dim IntTimeNow As Integer = TimeNow.Hour * 10000 + TimeNow.Minute * 100 + TimeNow.Second
            If TImportIni = 0 Or TImportFin = 0 Or IntTimeNow < TImportIni Or IntTimeNow > TImportFin Then
                Exit Sub
            End If

            ' TImportInt is in seconds. If the last run was at 10:00:00 and TImportInt is 300,
            ' nothing runs until after 10:05:00. ProdGuTime is updated before the files are read,
            ' so a run that fails still waits a full interval.
            Dim NewTimeAlgo As System.DateTime = Azienda.ProdGuTime.Add(New System.TimeSpan(0, 0, TImportInt))
            If TimeNow <= NewTimeAlgo Then
                Exit Sub
            End If
            Azienda.ProdGuTime = TimeNow

            Dim ReportTitle As String = "Report importazione lavori"
            ' Each column key given to TableColumnAdd is the same name later passed to
            ' ReportHtmlRowValue for that cell.
            Dim LogReport As GoMailReport.GoMailReport = New GoMailReport.GoMailReport
            LogReport.Title = ReportTitle
            LogReport.Message = ReportTitle
            LogReport.TableTitleBackColor = "#228b22"
            LogReport.TableTitleForeColor = "#ffffff"
            LogReport.TableWidth = "1200px"

            LogReport.TableColumnAdd(New GoMailReportColumn("Comment", "Macchina", "20%", GoMailReportColumn.eVarType.VarString))
            LogReport.TableColumnAdd(New GoMailReportColumn("Program", "Programma", "40%", GoMailReportColumn.eVarType.VarString))
            LogReport.TableColumnAdd(New GoMailReportColumn("RecordDate", "Data", "10%", GoMailReportColumn.eVarType.VarDate))
            LogReport.TableColumnAdd(New GoMailReportColumn("RecordTime", "Orario", "10%", GoMailReportColumn.eVarType.VarTimeLong))
            LogReport.TableColumnAdd(New GoMailReportColumn("DurationUnit", "Unità di lavoro", "10%", GoMailReportColumn.eVarType.VarString))
            LogReport.TableColumnAdd(New GoMailReportColumn("Duration", "Durata del lavoro", "10%", GoMailReportColumn.eVarType.VarNumeric))
            LogReport.ReportHtmlStart()

            ' Only .xml files directly in PathImport are read; subfolders are ignored.
            For Each StrNomeFile As String In My.Computer.FileSystem.GetFiles(PathImport, FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
                Dim MyXmlDocument As System.Xml.XmlDocument = New XmlDocument
                MyXmlDocument.Load(StrNomeFile)
                ' Each ARRAYITEM element anywhere in the file is one record. If a child element is
                ' missing, SelectSingleNode returns Nothing and reading InnerText throws, which
                ' ends the whole run through the Catch.
                For Each MyXmlNode As XmlNode In MyXmlDocument.SelectNodes("//ARRAYITEM")
                    Dim FileIndexXml As Int16 = Convert.ToInt16(MyXmlNode.Attributes("INDEX").InnerText)
                    Dim StrRecordDateTime As String = MyXmlNode.SelectSingleNode("RECORDDATETIME").InnerText

                    Dim RecordDate As Integer = 0
                    Dim RecordTime As Integer = 0

                    Dim Inserted As Boolean = False
                    ' A 14-character RECORDDATETIME is split into its first 8 and last 6
                    ' characters, each taken as an integer only if numeric; for example, a time
                    ' part of "093015" gives 93015. Any other length, or a non-numeric part,
                    ' leaves that value at 0.
                    If StrRecordDateTime.Length = 14 Then

                        If IsNumeric(StrRecordDateTime.Substring(0, 8)) = True Then
                            RecordDate = Convert.ToInt32(StrRecordDateTime.Substring(0, 8))
                        End If
                        If IsNumeric(StrRecordDateTime.Substring(8, 6)) = True Then
                            RecordTime = Convert.ToInt32(StrRecordDateTime.Substring(8, 6))
                        End If
                    End If

                    Using SqlConnect As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)
                        SqlConnect.Open()

                        Using SqlCommand As New SqlClient.SqlCommand("sp_GuQM_Ins", SqlConnect)
                            SqlCommand.CommandType = CommandType.StoredProcedure
                            ' A CommandTimeout of 0 lets the procedure run with no time limit.
                            SqlCommand.CommandTimeout = 0

                            With SqlCommand
                                .Parameters.Add("FileXml", SqlDbType.VarChar, 50)
                                .Parameters("FileXml").Direction = ParameterDirection.Input
                                ' Only the file name, without its folder, is sent. Together with
                                ' the INDEX attribute it identifies the record.
                                .Parameters("FileXml").Value = Path.GetFileName(StrNomeFile)

                                .Parameters.Add("FileIndexXml", SqlDbType.SmallInt)
                                .Parameters("FileIndexXml").Direction = ParameterDirection.Input
                                .Parameters("FileIndexXml").Value = FileIndexXml

                                .Parameters.Add("Kind", SqlDbType.SmallInt)
                                .Parameters("Kind").Direction = ParameterDirection.Input
                                .Parameters("Kind").Value = Convert.ToInt16(MyXmlNode.SelectSingleNode("KIND").InnerText)

                                .Parameters.Add("Origin", SqlDbType.VarChar, 30)
                                .Parameters("Origin").Direction = ParameterDirection.Input
                                .Parameters("Origin").Value = MyXmlNode.SelectSingleNode("ORIGIN").InnerText.Trim

                                .Parameters.Add("Comment", SqlDbType.VarChar, 15)
                                .Parameters("Comment").Direction = ParameterDirection.Input
                                .Parameters("Comment").Value = MyXmlNode.SelectSingleNode("COMMENT").InnerText.Trim

                                .Parameters.Add("TaskId", SqlDbType.SmallInt)
                                .Parameters("TaskId").Direction = ParameterDirection.Input
                                .Parameters("TaskId").Value = Convert.ToInt16(MyXmlNode.SelectSingleNode("TASKID").InnerText)

                                .Parameters.Add("StationId", SqlDbType.SmallInt)
                                .Parameters("StationId").Direction = ParameterDirection.Input
                                .Parameters("StationId").Value = Convert.ToInt16(MyXmlNode.SelectSingleNode("STATIONID").InnerText)

                                .Parameters.Add("DurationUnit", SqlDbType.VarChar, 15)
                                .Parameters("DurationUnit").Direction = ParameterDirection.Input
                                .Parameters("DurationUnit").Value = MyXmlNode.SelectSingleNode("DURATIONUNIT").InnerText.Trim

                                .Parameters.Add("Duration", SqlDbType.Int)
                                .Parameters("Duration").Direction = ParameterDirection.Input
                                .Parameters("Duration").Value = Convert.ToInt32(MyXmlNode.SelectSingleNode("DURATION").InnerText)

                                .Parameters.Add("PartCounter", SqlDbType.SmallInt)
                                .Parameters("PartCounter").Direction = ParameterDirection.Input
                                .Parameters("PartCounter").Value = Convert.ToInt16(MyXmlNode.SelectSingleNode("PART_COUNTER").InnerText)

                                .Parameters.Add("RecordDate", SqlDbType.Int)
                                .Parameters("RecordDate").Direction = ParameterDirection.Input
                                .Parameters("RecordDate").Value = RecordDate

                                .Parameters.Add("RecordTime", SqlDbType.Int)
                                .Parameters("RecordTime").Direction = ParameterDirection.Input
                                .Parameters("RecordTime").Value = RecordTime

                                .Parameters.Add("Program", SqlDbType.VarChar, 30)
                                .Parameters("Program").Direction = ParameterDirection.Input
                                .Parameters("Program").Value = MyXmlNode.SelectSingleNode("PROGRAM").InnerText.Trim

                                .Parameters.Add("Inserted", SqlDbType.Bit)
                                .Parameters("Inserted").Direction = ParameterDirection.Output

                                .ExecuteNonQuery()

                                ' The procedure's output bit decides whether this record shows up
                                ' in the report.
                                Inserted = CType(.Parameters("Inserted").Value, Boolean)
                            End With

                        End Using
                    End Using

                    If Inserted = True Then

                        LogReport.ReportHtmlRowValue("Comment", MyXmlNode.SelectSingleNode("COMMENT").InnerText.Trim)
                        LogReport.ReportHtmlRowValue("Program", MyXmlNode.SelectSingleNode("PROGRAM").InnerText.Trim)
                        LogReport.ReportHtmlRowValue("RecordDate", RecordDate)
                        LogReport.ReportHtmlRowValue("RecordTime", RecordTime)
                        LogReport.ReportHtmlRowValue("DurationUnit", MyXmlNode.SelectSingleNode("DURATIONUNIT").InnerText.Trim)
                        LogReport.ReportHtmlRowValue("Duration", MyXmlNode.SelectSingleNode("DURATION").InnerText.Trim)

                        ' Ends the current table row once all six cells have been set.
                        LogReport.ReportHtmlRow("")

                    End If
                Next
            Next

            ' The count is used as a Boolean, so the report is closed and mailed only when at
            ' least one row was added.
            If LogReport.QueryHtmlRowsCount Then
                LogReport.ReportHtmlEnd()
                MailSend(Azienda, MailSmtpUser, "", MailTo, "", "", ReportTitle, LogReport.HtmlText, "", "", 0)
            End If
        Catch ex As Exception
            EventLog.WriteEntry("ImportProduzionePrisaViaSync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Walks MacchineOpeDrv01 in JTab order and syncs each machine that has FTP settings and a time
    ''' window, using a separate interval per machine kept in Azienda.MacchinaOpeDrv01Time. For a
    ''' due machine it lists the remote CSV files, processes each one with ImportMacOpeDrv01File,
    ''' and keeps a local backup under BackupMacOpe\JTab. It then mails a report of the production
    ''' phases that match the imported item and lot pairs. The data reader stays open on the same
    ''' connection while the FTP and mail work for each row is done.
    ''' </summary>
    Private Sub ImportMacOpeDrv01Sync(ByRef Azienda As GoAzienda)
        Try

            Dim StrJTab As String = ""
            Dim FtpHost As String = ""
            Dim FtpUser As String = ""
            Dim FtpPassword As String = ""
            Dim FtpRcvPath As String = ""
            Dim SmtpUser As String = ""
            Dim MailTo As String = ""
            Dim TSyncIni As Integer = 0
            Dim TSyncFin As Integer = 0
            Dim TSyncInt As Integer = 0

            Dim TimeNow As Date = Nothing
            Dim NewTimeAlgo As Date = Nothing
            Dim IntTimeNow As Integer = 0

            Dim SqlClientRd As SqlClient.SqlDataReader

            Using SqlClientConn As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)
                SqlClientConn.Open()

                Dim SqlQuery As String = ""
                SqlQuery = ""
                ' The query already leaves out machines with no FTP credentials or a zero window
                ' bound. The same window test is repeated inside the loop together with the
                ' current time.
                SqlQuery += "SELECT * "
                SqlQuery += "FROM MacchineOpeDrv01 "
                SqlQuery += "WHERE FtpServer <> '' "
                SqlQuery += "AND FtpUser <> '' "
                SqlQuery += "AND FtpPassword <> '' "
                SqlQuery += "AND TSyncIni <> 0 "
                SqlQuery += "AND TSyncFin <> 0 "
                SqlQuery += "ORDER BY JTab"

                Using SqlClientCmd As New SqlClient.SqlCommand(SqlQuery, SqlClientConn)
                    SqlClientCmd.CommandType = CommandType.Text
                    SqlClientRd = SqlClientCmd.ExecuteReader()
                    Do While SqlClientRd.Read = True
                        StrJTab = SqlClientRd("JTab").ToString.Trim
                        FtpHost = SqlClientRd("FtpServer").ToString.Trim
                        FtpUser = SqlClientRd("FtpUser").ToString.Trim
                        FtpPassword = SqlClientRd("FtpPassword").ToString.Trim
                        FtpRcvPath = SqlClientRd("FtpRcvPath").ToString.Trim
                        SmtpUser = SqlClientRd("SmtpUser").ToString.Trim
                        MailTo = SqlClientRd("MailTo").ToString.Trim

                        TSyncIni = CType(SqlClientRd("TSyncIni"), Integer)
                        TSyncFin = CType(SqlClientRd("TSyncFin"), Integer)
                        TSyncInt = CType(SqlClientRd("TSyncInt"), Integer)

                        TimeNow = System.DateTime.Now
                        IntTimeNow = TimeNow.Hour * 10000 + TimeNow.Minute * 100 + TimeNow.Second

                        ' Same HHMMSS comparison as the XML import. GoTo jumps to the label at the
                        ' end of the loop body, so this machine is skipped and the next row is
                        ' read.
                        If (TSyncIni = 0 Or TSyncFin = 0 Or IntTimeNow < TSyncIni Or IntTimeNow > TSyncFin) Then
                            GoTo NextServer
                        End If

                        ' Each machine waits TSyncInt seconds from its own last sync.
                        NewTimeAlgo = MacOpeDrvLastTime(Azienda.MacchinaOpeDrv01Time, StrJTab).Add(New System.TimeSpan(0, 0, TSyncInt))

                        If TimeNow <= NewTimeAlgo Then
                            GoTo NextServer
                        End If
                        ' The Dictionary indexer adds the key the first time. The time is stored
                        ' before any transfer, so a failing machine still waits TSyncInt seconds
                        ' before its next try.
                        Azienda.MacchinaOpeDrv01Time(StrJTab) = TimeNow
                        ' The backup folders are created when missing, so the later File.Copy
                        ' always has an existing target folder.
                        If System.IO.Directory.Exists(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe")) = False Then
                            System.IO.Directory.CreateDirectory(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe"))
                        End If
                        If System.IO.Directory.Exists(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe", StrJTab)) = False Then
                            System.IO.Directory.CreateDirectory(IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe", StrJTab))
                        End If
                        ' Filled by ImportMacOpeDrv01File across all files of this machine, then
                        ' used to build the WHERE clause of the report query.
                        Dim InListMacOpeDrv01 As List(Of GoMacOpeDrv01) = New List(Of GoMacOpeDrv01)

                        ' FtpHost now holds the full folder URL, and every later FTP call for this
                        ' machine receives that URL.
                        FtpHost = "ftp://" & FtpHost & "/" & FtpRcvPath
                        ' ListDirectory with a *.csv mask returns one name per line. The timeout
                        ' is in milliseconds, so 180000 is three minutes.
                        Dim myFtpWebRequest As System.Net.FtpWebRequest = CType(Net.WebRequest.Create(FtpHost & "/*.csv"), System.Net.FtpWebRequest)
                        myFtpWebRequest.UseBinary = True
                        myFtpWebRequest.Timeout = 180000
                        myFtpWebRequest.Method = System.Net.WebRequestMethods.Ftp.ListDirectory
                        myFtpWebRequest.Credentials = New System.Net.NetworkCredential(FtpUser, FtpPassword)

                        Using myFtpWebResponseStream As IO.Stream = CType(myFtpWebRequest.GetResponse, Net.FtpWebResponse).GetResponseStream()
                            Using myFtpWebResponseStreamReader As IO.StreamReader = New IO.StreamReader(myFtpWebResponseStream)
                                Dim StrNameFile As String = myFtpWebResponseStreamReader.ReadLine
                                Do While (StrNameFile Is Nothing) = False
                                    ' A file is processed only when DownloadFtpFile returns False.
                                    ' Its local path is built from the temp folder plus the listed
                                    ' file name.
                                    If DownloadFtpFile(FtpHost, FtpUser, FtpPassword, StrNameFile) = False Then
                                        Dim LocalFilePath As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetFileName(StrNameFile))
                                        Dim LocalFilePathBack As String = IO.Path.Combine(Azienda.DirProgrammi, "BackupMacOpe", StrJTab, IO.Path.GetFileName(StrNameFile))

                                        'Elaborazione MacOpeDrv01
                                        If ImportMacOpeDrv01File(Azienda, LocalFilePath, InListMacOpeDrv01) = True Then
                                            ' File.Copy without the overwrite flag throws if the
                                            ' target exists, so an older backup with the same name
                                            ' is deleted first.
                                            If IO.File.Exists(LocalFilePathBack) = True Then
                                                IO.File.Delete(LocalFilePathBack)
                                            End If
                                            IO.File.Copy(LocalFilePath, LocalFilePathBack)
                                            IO.File.Delete(LocalFilePath)
                                            If DeleteFtpFile(FtpHost, FtpUser, FtpPassword, StrNameFile) = True Then
                                                EventLog.WriteEntry("ImportMacOpeDrv01Sync (" & Azienda.NomeDb & ") - Errore DeleteFtpFile")
                                            End If

                                        End If
                                    End If
                                    StrNameFile = myFtpWebResponseStreamReader.ReadLine
                                Loop
                            End Using
                        End Using

                        ' Count is used as a Boolean, so the report query is built only when at
                        ' least one item was collected.
                        If InListMacOpeDrv01.Count Then
                            SqlQuery = ""
                            SqlQuery += "SELECT Articoli.Ca, "
                            SqlQuery += "       Articoli.DesArt, "
                            SqlQuery += "       OrdPrcFas.Qt, "
                            SqlQuery += "       OrdPrcFas.QtProd, "
                            SqlQuery += "       OrdPrcFas.YLotto, "
                            SqlQuery += "       OrdPrcFas.DInizio, "
                            SqlQuery += "       OrdPrcFas.TInizio, "
                            SqlQuery += "       OrdPrcFas.DFine, "
                            SqlQuery += "       OrdPrcFas.TFine, "
                            SqlQuery += "       OrdPrcFas.DesStato "
                            SqlQuery += "FROM   OrdPrcFas "
                            SqlQuery += "INNER  JOIN Articoli "
                            SqlQuery += "ON     Articoli.CaId = OrdPrcFas.CaId "
                            For Each MacOpeDrv01 As GoMacOpeDrv01 In InListMacOpeDrv01
                                ' The first pair opens "WHERE (" and each later one adds "OR ",
                                ' with single quotes doubled inside the values. For example, items
                                ' A/L1 and B/L2 give WHERE ((Articoli.Ca = 'A' AND
                                ' OrdPrcFas.YLotto = 'L1') OR (Articoli.Ca = 'B' AND
                                ' OrdPrcFas.YLotto = 'L2') ).
                                SqlQuery += IIf(SqlQuery.Contains("WHERE ("), "OR ", "WHERE (") & "(Articoli.Ca = '" & Replace(MacOpeDrv01.Ca, "'", "''") & "' AND OrdPrcFas.YLotto = '" & Replace(MacOpeDrv01.YLotto, "'", "''") & "') "
                            Next
                            ' Closes the parenthesis opened along with the first condition.
                            SqlQuery += ") "
                            SqlQuery += "ORDER BY Articoli.Ca, OrdPrcFas.YLotto"

                            Dim ReportTitle As String = "Report importazione dati da AXOMATIC"

                            Dim LogReport As GoMailReport.GoMailReport = New GoMailReport.GoMailReport
                            ' The report runs Query itself through ConnectionString and
                            ' DataBaseName when ReportHtmlExecuteQuery is called, and builds
                            ' HtmlText from the rows it gets.
                            LogReport.ConnectionString = Azienda.ConnectionString
                            LogReport.DataBaseName = Azienda.NomeDb
                            LogReport.Title = ReportTitle
                            LogReport.Message = ReportTitle
                            LogReport.TableTitleBackColor = "#228b22"
                            LogReport.TableTitleForeColor = "#ffffff"
                            LogReport.TableWidth = "1200px"

                            LogReport.TableColumnAdd(New GoMailReportColumn("Ca", "Codice", "10%", GoMailReportColumn.eVarType.VarString))
                            LogReport.TableColumnAdd(New GoMailReportColumn("DesArt", "Descrizione", "20%", GoMailReportColumn.eVarType.VarString))
                            LogReport.TableColumnAdd(New GoMailReportColumn("YLotto", "Lotto", "10%", GoMailReportColumn.eVarType.VarString))
                            LogReport.TableColumnAdd(New GoMailReportColumn("Qt", "Quantità da produrre", "10%", GoMailReportColumn.eVarType.VarNumeric, , True))
                            LogReport.TableColumnAdd(New GoMailReportColumn("QtProd", "Quantità prodotta", "10%", GoMailReportColumn.eVarType.VarNumeric, , True))
                            LogReport.TableColumnAdd(New GoMailReportColumn("DInizio", "Data inizio", "5%", GoMailReportColumn.eVarType.VarDate))
                            LogReport.TableColumnAdd(New GoMailReportColumn("TInizio", "Ora inizio", "5%", GoMailReportColumn.eVarType.VarTimeLong))
                            LogReport.TableColumnAdd(New GoMailReportColumn("DFine", "Data fine", "5%", GoMailReportColumn.eVarType.VarDate))
                            LogReport.TableColumnAdd(New GoMailReportColumn("TFine", "Ora fine", "5%", GoMailReportColumn.eVarType.VarTimeLong))
                            LogReport.TableColumnAdd(New GoMailReportColumn("DesStato", "Stato", "20%", GoMailReportColumn.eVarType.VarString))

                            LogReport.Query = SqlQuery
                            LogReport.ReportHtmlExecuteQuery()

                            ' Mail goes out only when the query returned rows, to the SmtpUser and
                            ' MailTo of this machine.
                            If LogReport.QueryHtmlRowsCount Then
                                MailSend(Azienda, SmtpUser, "", MailTo, "", "", ReportTitle, LogReport.HtmlText, "", "", 0)
                            End If

                        End If
' Target of the GoTo jumps. It sits at the end of the loop body, so each skip moves straight on to
' the next machine row.
NextServer:
                    Loop
                    SqlClientRd.Close()
                End Using
            End Using

        Catch ex As Exception
            ' An exception from any one machine ends the loop for all the machines after it in
            ' this run. Those machines keep their old timestamps and are tried again on the next
            ' call.
            EventLog.WriteEntry("ImportMacOpeDrv01Sync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub
End Class
