' Imports machine-production data into the company database in three ways. A CSV reader updates
' production phases through sp_OrdPrcFas_Upd. The Drv02 sync reads finished lots from each cell's
' external SQL Server, marks them there, records them through sp_DocTesLav_Upd and mails an HTML
' report. The Drv04 sync scans folders and registers every file through sp_MacchineOpePrg_Ins.
' Both sync methods use the same gate: an inclusive HHMMSS daily window plus a minimum interval in
' seconds, with the last-run time kept per JTab on GoAzienda. Sync errors are written to the event
' log rather than thrown.
Imports System.IO
Imports System.Data.SqlClient
Imports GoPlusDogane
Imports GoPlusDogane.Basi

Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Reads a comma-separated export and treats the first line as a header. For each data row with
    ''' exactly nine fields, it appends a GoMacOpeDrv01 (Ca, YLotto) to DocDati and calls
    ''' sp_OrdPrcFas_Upd. Reading stops at the first row with any other field count, so no later row
    ''' is read. The result is True only when at least one nine-field row was processed; a
    ''' header-only file, or one whose first data row is malformed, gives False with DocDati
    ''' unchanged.
    ''' </summary>
    Private Function ImportMacOpeDrv01File(ByRef Azienda As GoAzienda, ByVal NomeFile As String, ByRef DocDati As List(Of GoMacOpeDrv01)) As Boolean
        Dim myRet As Boolean = False

        Dim rowContents As String = ""

        Dim Ca As String = ""
        Dim YLotto As String = ""
        Dim rowElsylabStartProdTime As String = ""
        Dim rowElsylabEndProdTime As String = ""
        Dim GoDInizio As Integer = 0
        Dim GoTInizio As Integer = 0
        Dim GoDFine As Integer = 0
        Dim GoTFine As Integer = 0
        Dim QtProd As Integer = 0

        Dim DesStato As String = ""

        Dim righeLette As Integer = 0

        ' The en-US culture makes "." the decimal separator when QtProd is parsed, whatever the
        ' regional settings of the service account.
        Dim Provider As New Globalization.CultureInfo("en-US")

        ' Using disposes the reader even when a parse or database call throws; those exceptions
        ' are not caught here and go to the caller.
        Using objReader As New IO.StreamReader(NomeFile)


        Do While objReader.EndOfStream = False

            righeLette += 1

            rowContents = objReader.ReadLine()

            ' The first line is always skipped as a header, whatever it contains.
            If righeLette = 1 Then
                Continue Do
            End If

            ' Split on a bare comma ignores the quotes, so a quoted value that contains a comma
            ' yields more than nine fields and ends the read.
            Dim rowArray() As String = rowContents.Split(CChar(","))

            ' Only fields 0, 1, 2, 4, 7 and 8 are used; fields 3, 5 and 6 only count toward the
            ' required nine.
            If rowArray.Length = 9 Then
                myRet = True

                'il file csv contiene gia gli apici quindi vengono rimossi con Replace
                rowElsylabStartProdTime = rowArray(0).Trim.Replace("""", "")
                rowElsylabEndProdTime = rowArray(1).Trim.Replace("""", "")
                YLotto = rowArray(2).Trim.Replace("""", "")
                Ca = rowArray(4).Trim.Replace("""", "")
                ' The value is parsed as a decimal and then passed to CInt, which rounds half to
                ' even: "12.5" gives 12 and "13.5" gives 14.
                QtProd = CInt(Convert.ToDecimal(rowArray(7).Trim.Replace("""", ""), Provider))
                DesStato = rowArray(8).Trim.Replace("""", "")

                QtProd = Convert.ToInt32(Hex(QtProd))

                ' The entry is added before the database call, so if the update throws, DocDati
                ' already holds this row.
                DocDati.Add(New GoMacOpeDrv01(Ca, YLotto))

                ' Only a 19-character stamp is split. Characters 0–9 are the date with dashes
                ' removed, giving a yyyyMMdd integer. Characters 11–18 are the time with dots
                ' removed, so "10.15.30" gives 101530. Any other length sends 0 for both.
                If rowElsylabStartProdTime.Length = 19 Then
                    GoDInizio = Convert.ToInt32(rowElsylabStartProdTime.Substring(0, 10).Replace("-", ""))
                    GoTInizio = Convert.ToInt32(rowElsylabStartProdTime.Substring(11, 8).Replace(".", ""))
                Else
                    GoDInizio = 0
                    GoTInizio = 0
                End If

                ' The end stamp follows the same 19-character rule and falls back to 0 and 0 in
                ' the same way.
                If rowElsylabEndProdTime.Length = 19 Then
                    GoDFine = Convert.ToInt32(rowElsylabEndProdTime.Substring(0, 10).Replace("-", ""))
                    GoTFine = Convert.ToInt32(rowElsylabEndProdTime.Substring(11, 8).Replace(".", ""))
                Else
                    GoDFine = 0
                    GoTFine = 0
                End If

                ' A new connection is opened and closed for each row, so each row's update stands
                ' on its own, and earlier rows stay written if a later one throws.
                Using sqlConnection1 As New SqlConnection(Azienda.ConnectionStringAzienda)
                    sqlConnection1.Open()
                    Using sqlCommand1 As New SqlCommand("sp_OrdPrcFas_Upd", sqlConnection1)
                        sqlCommand1.CommandType = CommandType.StoredProcedure
                        sqlCommand1.CommandTimeout = Azienda.CommandTimeout

                        With sqlCommand1

                            ' DocId and JMacOpe are always sent as 0 and an empty string; only Ca,
                            ' YLotto, quantity, times and status carry values from the file.
                            .Parameters.Add("DocId", SqlDbType.Int)
                            .Parameters("DocId").Direction = ParameterDirection.Input
                            .Parameters("DocId").Value = 0

                            .Parameters.Add("JMacOpe", SqlDbType.VarChar, 4)
                            .Parameters("JMacOpe").Direction = ParameterDirection.Input
                            .Parameters("JMacOpe").Value = ""

                            .Parameters.Add("Ca", SqlDbType.VarChar, 30)
                            .Parameters("Ca").Direction = ParameterDirection.Input
                            .Parameters("Ca").Value = Ca

                            .Parameters.Add("YLotto", SqlDbType.VarChar, 30)
                            .Parameters("YLotto").Direction = ParameterDirection.Input
                            .Parameters("YLotto").Value = YLotto

                            ' Declared as decimal(18,5), though the value passed is always the
                            ' whole number computed above.
                            .Parameters.Add("QtProd", SqlDbType.Decimal)
                            .Parameters("QtProd").Direction = ParameterDirection.Input
                            .Parameters("QtProd").Precision = 18
                            .Parameters("QtProd").Scale = 5
                            .Parameters("QtProd").Value = QtProd

                            .Parameters.Add("DInizio", SqlDbType.Int)
                            .Parameters("DInizio").Direction = ParameterDirection.Input
                            .Parameters("DInizio").Value = GoDInizio

                            .Parameters.Add("TInizio", SqlDbType.Int)
                            .Parameters("TInizio").Direction = ParameterDirection.Input
                            .Parameters("TInizio").Value = GoTInizio

                            .Parameters.Add("DFine", SqlDbType.Int)
                            .Parameters("DFine").Direction = ParameterDirection.Input
                            .Parameters("DFine").Value = GoDFine

                            .Parameters.Add("TFine", SqlDbType.Int)
                            .Parameters("TFine").Direction = ParameterDirection.Input
                            .Parameters("TFine").Value = GoTFine

                            .Parameters.Add("DesStato", SqlDbType.VarChar, 50)
                            .Parameters("DesStato").Direction = ParameterDirection.Input
                            .Parameters("DesStato").Value = DesStato

                            .ExecuteNonQuery()

                        End With

                    End Using
                End Using
            Else
                ' A row with the wrong field count ends the whole file, not just that row.
                Exit Do
            End If

        Loop

        objReader.Close()
        End Using

        Return myRet
    End Function

    ''' <summary>
    ''' Each MacchineOpeDrv02 row is a cell with its own external SQL Server. When the cell's window
    ''' and interval allow, the method reads that server's finished lots for the cell and marks each
    ''' one there. It then records each lot in the company database and adds it to an HTML report,
    ''' which is mailed to the cell's recipients when it has rows.
    ''' </summary>
    Private Sub ImportMacOpeDrv02Sync(ByRef Azienda As GoAzienda)
        Try
            Dim Ora2 As Date = Nothing

            Dim MailSubject As String = ""
            Dim MailReport As GoMailReport.GoMailReport

            ' cn is not in a Using block; the Finally below disposes it, and the exception then
            ' moves on to the outer Catch.
            Dim cn As New SqlConnection(Azienda.ConnectionStringAzienda)

            Dim ScriptSql As String = ""
            Dim ConnectionString As String = ""

            Try

                cn.Open()

                ScriptSql = ""
                ScriptSql += "SELECT * "
                ScriptSql += "FROM MacchineOpeDrv02 "
                ' Only cells with full SQL Server access and a non-zero window are read. Ordering
                ' by JTab fixes the processing order, and so decides which cells are skipped when
                ' an earlier one throws.
                ScriptSql += "WHERE SqlServer <> '' "
                ScriptSql += "AND SqlUser <> '' "
                ScriptSql += "AND SqlPassword <> '' "
                ScriptSql += "AND SqlDatabase <> '' "
                ScriptSql += "AND TSyncIni <> 0 "
                ScriptSql += "AND TSyncFin <> 0 "
                ScriptSql += "ORDER BY JTab"

                Using myCmd As New SqlCommand(ScriptSql, cn)

                    myCmd.CommandType = CommandType.Text

                    Dim rowNomeCella As String = ""

                    Dim rowJTab As String = ""
                    Dim rowServerSql As String = ""
                    Dim rowUser As String = ""
                    Dim rowPassword As String = ""
                    Dim rowDatabase As String = ""
                    Dim rowSmtpUser As String = ""
                    Dim rowMailTo As String = ""

                    Dim rowTimerSyncIni As Integer = 0
                    Dim rowTimerSyncFin As Integer = 0
                    Dim rowTimerSyncInt As Integer = 0

                    Dim rowNow As Date = Nothing
                    Dim rowTimeSync As Integer = 0


                    ' While dr is open it keeps cn busy, so every other command in this loop opens
                    ' its own connection.
                    Dim dr As SqlDataReader = myCmd.ExecuteReader

                    While dr.Read

                        rowJTab = dr("JTab").ToString.Trim

                        rowServerSql = dr("SqlServer").ToString.Trim
                        rowUser = dr("SqlUser").ToString.Trim
                        rowPassword = dr("SqlPassword").ToString.Trim
                        rowDatabase = dr("SqlDatabase").ToString.Trim

                        rowNomeCella = dr("NomeCella").ToString.Trim

                        rowSmtpUser = dr("SmtpUser").ToString.Trim
                        rowMailTo = dr("MailTo").ToString.Trim

                        rowTimerSyncIni = CType(dr("TSyncIni"), Integer)
                        rowTimerSyncFin = CType(dr("TSyncFin"), Integer)
                        rowTimerSyncInt = CType(dr("TSyncInt"), Integer)

                        rowNow = Date.Now
                        ' The current time is packed as an HHMMSS integer, the same form as
                        ' TSyncIni and TSyncFin: 14:05:09 gives 140509.
                        rowTimeSync = (rowNow.Hour * 10000) + (rowNow.Minute * 100) + rowNow.Second

                        ' Repeats the query's own filter, as a guard for rows whose window values
                        ' are zero.
                        If rowTimerSyncIni = 0 Or rowTimerSyncFin = 0 Then
                            Continue While
                        End If

                        ' The window is inclusive at both ends: with 080000 and 180000, a pass at
                        ' 18:00:00 runs and one at 18:00:01 is skipped. If TSyncIni is greater
                        ' than TSyncFin, no time of day passes both tests and the cell never
                        ' syncs.
                        If rowTimeSync < rowTimerSyncIni Then
                            Continue While
                        End If

                        If rowTimeSync > rowTimerSyncFin Then
                            Continue While
                        End If

                        ' The interval is measured from the last sync of this cell. The test is
                        ' strict: with 60 seconds after a sync at 10:00:00, the next run is the
                        ' first pass after 10:01:00.
                        Ora2 = MacOpeDrvLastTime(Azienda.MacchinaOpeDrv02Time, rowJTab).Add(New TimeSpan(0, 0, rowTimerSyncInt))

                        If rowNow <= Ora2 Then
                            Continue While
                        End If

                        ' The time is stored before any work, so it marks an attempt rather than a
                        ' success, and a cell that fails waits a full interval before it is tried
                        ' again.
                        Azienda.MacchinaOpeDrv02Time(rowJTab) = rowNow

                        ConnectionString = ""
                        ' Built from the row's four fields using SQL Server authentication, one
                        ' new string for each cell.
                        ConnectionString += "Data Source=" & rowServerSql & ";"
                        ConnectionString += "User Id=" & rowUser & ";"
                        ConnectionString += "Password=" & rowPassword & ";"
                        ConnectionString += "Database=" & rowDatabase & ";"

                        MailSubject = "Report importazione dati da ELSYST"

                        ' A new report is built for each cell. The six column keys must match the
                        ' keys used in the ReportHtmlRowValue calls below. ReportHtmlStart comes
                        ' before the rows and ReportHtmlEnd after them.
                        MailReport = New GoMailReport.GoMailReport()
                        MailReport.Title = MailSubject
                        MailReport.Message = MailSubject
                        MailReport.TableTitleBackColor = "#228b22"
                        MailReport.TableTitleForeColor = "#ffffff"
                        MailReport.TableWidth = "1200px"
                        MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("YLotto", "Lotto", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                        MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DInizio", "Data inizio", "10%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
                        MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("TInizio", "Ora inizio", "10%", GoMailReport.GoMailReportColumn.eVarType.VarTimeLong, "", False, "", "", False, "", False, "", 0))
                        MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DFine", "Data fine", "10%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
                        MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("TFine", "Ora fine", "10%", GoMailReport.GoMailReportColumn.eVarType.VarTimeLong, "", False, "", "", False, "", False, "", 0))
                        MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesStato", "Stato", "40%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                        MailReport.ReportHtmlStart()

                        ' If this connection fails to open, the exception leaves the cell loop,
                        ' and any cells after this one wait for the next pass.
                        Using MSSQLConnection As New SqlConnection(ConnectionString)

                            MSSQLConnection.Open()

                            ScriptSql = ""
                            ScriptSql += "SELECT * "
                            ScriptSql += "FROM Lavorazione "
                            ScriptSql += "WHERE [Nome Cella] = @NomeCella "
                            ' Only lots in state 2 with both cycle times set are read. Each one is
                            ' moved to state 3 below, so it is not picked up again on later
                            ' passes.
                            ScriptSql += "AND [Stato] = 2 "
                            ScriptSql += "AND [Inizio ciclo] IS NOT NULL "
                            ScriptSql += "AND [Fine ciclo] IS NOT NULL"

                            Using MSSQLCommand As New SqlCommand(ScriptSql, MSSQLConnection)

                                MSSQLCommand.CommandType = CommandType.Text
                                MSSQLCommand.Parameters.AddWithValue("@NomeCella", rowNomeCella)

                                Dim MSSQLDr As SqlDataReader

                                MSSQLDr = MSSQLCommand.ExecuteReader

                                ' The order for each lot is: state 3 in the external database,
                                ' then the company update, then the report row. If
                                ' sp_DocTesLav_Upd throws, the lot is already at state 3 and will
                                ' not be read again by this query.
                                While MSSQLDr.Read

                                    ScriptSql = ""
                                    ScriptSql += "UPDATE Lavorazione "
                                    ScriptSql += "SET Stato = 3 "
                                    ' The match is on Lotto alone, so every Lavorazione row with
                                    ' this lot moves to state 3, whatever its cell or current
                                    ' state.
                                    ScriptSql += "WHERE Lotto = @Lotto"

                                    ' A second connection to the same server is needed because
                                    ' MSSQLConnection is held by the open MSSQLDr.
                                    Using MSSQLConnection2 As New SqlConnection(ConnectionString)

                                        MSSQLConnection2.Open()

                                        Using myMSSQLCommand2 As New SqlCommand(ScriptSql, MSSQLConnection2)
                                            myMSSQLCommand2.CommandType = CommandType.Text
                                            myMSSQLCommand2.Parameters.AddWithValue("@Lotto", MSSQLDr("Lotto").ToString)
                                            myMSSQLCommand2.ExecuteNonQuery()
                                        End Using
                                    End Using

                                    ' The company database gets a new connection for each lot,
                                    ' which is opened and closed here.
                                    Using sqlConnection1 As New SqlConnection(Azienda.ConnectionStringAzienda)
                                        sqlConnection1.Open()
                                        Using sqlCommand1 As New SqlCommand("sp_DocTesLav_Upd", sqlConnection1)
                                            sqlCommand1.CommandType = CommandType.StoredProcedure
                                            sqlCommand1.CommandTimeout = Azienda.CommandTimeout

                                            With sqlCommand1

                                                .Parameters.Add("RigaId", SqlDbType.Int)
                                                .Parameters("RigaId").Direction = ParameterDirection.Input
                                                .Parameters("RigaId").Value = 0

                                                .Parameters.Add("DocId", SqlDbType.Int)
                                                .Parameters("DocId").Direction = ParameterDirection.Input
                                                .Parameters("DocId").Value = 0

                                                .Parameters.Add("JMacOpe", SqlDbType.VarChar, 4)
                                                .Parameters("JMacOpe").Direction = ParameterDirection.Input
                                                .Parameters("JMacOpe").Value = ""

                                                .Parameters.Add("DInvio", SqlDbType.Int)
                                                .Parameters("DInvio").Direction = ParameterDirection.Input
                                                .Parameters("DInvio").Value = -1

                                                .Parameters.Add("PInvio", SqlDbType.SmallInt)
                                                .Parameters("PInvio").Direction = ParameterDirection.Input
                                                .Parameters("PInvio").Value = -1

                                                .Parameters.Add("Ca", SqlDbType.VarChar, 30)
                                                .Parameters("Ca").Direction = ParameterDirection.Input
                                                .Parameters("Ca").Value = ""

                                                .Parameters.Add("YLotto", SqlDbType.VarChar, 30)
                                                .Parameters("YLotto").Direction = ParameterDirection.Input
                                                ' Only the lot, the cycle times and the status carry
                                                ' values from the external row; RigaId, DocId,
                                                ' JMacOpe, DInvio, PInvio, Ca and QtProd are fixed
                                                ' constants.
                                                .Parameters("YLotto").Value = MSSQLDr("Lotto").ToString

                                                .Parameters.Add("QtProd", SqlDbType.Decimal)
                                                .Parameters("QtProd").Direction = ParameterDirection.Input
                                                .Parameters("QtProd").Precision = 18
                                                .Parameters("QtProd").Scale = 5
                                                .Parameters("QtProd").Value = 0

                                                .Parameters.Add("DInizio", SqlDbType.Int)
                                                .Parameters("DInizio").Direction = ParameterDirection.Input
                                                ' The query filter guarantees both cycle columns are
                                                ' non-null, so CDate never receives DBNull here.
                                                .Parameters("DInizio").Value = GoPlusServiceModule.DateToGoData(CDate(MSSQLDr("Inizio ciclo")))

                                                .Parameters.Add("TInizio", SqlDbType.Int)
                                                .Parameters("TInizio").Direction = ParameterDirection.Input
                                                .Parameters("TInizio").Value = GoPlusServiceModule.DateToGoTimeLong(CDate(MSSQLDr("Inizio ciclo")))

                                                .Parameters.Add("DFine", SqlDbType.Int)
                                                .Parameters("DFine").Direction = ParameterDirection.Input
                                                .Parameters("DFine").Value = GoPlusServiceModule.DateToGoData(CDate(MSSQLDr("Fine ciclo")))

                                                .Parameters.Add("TFine", SqlDbType.Int)
                                                .Parameters("TFine").Direction = ParameterDirection.Input
                                                .Parameters("TFine").Value = GoPlusServiceModule.DateToGoTimeLong(CDate(MSSQLDr("Fine ciclo")))

                                                .Parameters.Add("DesStato", SqlDbType.VarChar, 50)
                                                .Parameters("DesStato").Direction = ParameterDirection.Input
                                                ' The fixed text "Terminato" is sent for every lot
                                                ' and is also written into the report's status
                                                ' column.
                                                .Parameters("DesStato").Value = "Terminato"

                                                .ExecuteNonQuery()

                                            End With

                                        End Using

                                    End Using

                                    ' The report values use the same conversions as the procedure
                                    ' parameters, so the mail shows exactly what was sent for each
                                    ' lot.
                                    MailReport.ReportHtmlRowValue("YLotto", MSSQLDr("Lotto").ToString)
                                    MailReport.ReportHtmlRowValue("DInizio", DateToGoData(CDate(MSSQLDr("Inizio ciclo"))))
                                    MailReport.ReportHtmlRowValue("TInizio", DateToGoTimeLong(CDate(MSSQLDr("Inizio ciclo"))))
                                    MailReport.ReportHtmlRowValue("DFine", DateToGoData(CDate(MSSQLDr("Fine ciclo"))))
                                    MailReport.ReportHtmlRowValue("TFine", DateToGoTimeLong(CDate(MSSQLDr("Fine ciclo"))))
                                    MailReport.ReportHtmlRowValue("DesStato", "Terminato")
                                    MailReport.ReportHtmlRow("")

                                End While

                                ' The reader is closed before the command and connection Using
                                ' blocks end.
                                MSSQLDr.Close()

                            End Using

                        End Using

                        MailReport.ReportHtmlEnd()

                        ' MailSend is skipped when QueryHtmlRowsCount is 0; otherwise it sends
                        ' from the cell's SmtpUser to its MailTo.
                        If MailReport.QueryHtmlRowsCount <> 0 Then
                            MailSend(Azienda, rowSmtpUser, "", rowMailTo, "", "", MailSubject, MailReport.HtmlText, "", "", 0)
                        End If

                    End While

                    dr.Close()

                End Using

            Finally

                ' This runs on success and on error alike, releasing the connection that held the
                ' cell list.
                cn.Dispose()

            End Try

        Catch ex As Exception

            ' Any exception stops the remaining cells for this company in this pass. The cell's
            ' timestamp has already been moved forward.
            EventLog.WriteEntry("ImportMacOpeDrv02Sync (" & Azienda.NomeDb & ") - Errore " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Each MacchineOpeDrv04 row with driver type "01" names a folder. When the row's window and
    ''' interval allow, every file under that folder is passed to ImportMacOpeDrv04File. The
    ''' last-run times for these rows are kept in MacchinaOpeDrv04Time, apart from the Drv02 times.
    ''' </summary>
    Private Sub ImportMacOpeDrv04Sync(ByRef Azienda As GoAzienda)

        Try

            Dim JTabCellaLavorazione As String = ""

            Dim MacchineOpeDrv04Path As String = ""

            Dim MacchineOpeDrv04TimerSyncIni As Integer = 0
            Dim MacchineOpeDrv04TimerSyncFin As Integer = 0
            Dim MacchineOpeDrv04TimerSyncInt As Integer = 0

            Dim MacchineOpeDrv04TimerSync As Date = Nothing
            Dim MacchineOpeDrv04TimerLast As Date = Nothing

            Dim tNow As Integer = 0

            Dim ScriptSql As String = ""

            Using MSSQL_Connection As New SqlConnection(Azienda.ConnectionStringAzienda)

                MSSQL_Connection.Open()

                ScriptSql = ""
                ScriptSql += "SELECT * "
                ScriptSql += "FROM MacchineOpeDrv04 "
                ' Only rows with driver type "01", a non-empty import path and a non-zero window
                ' are read, in JTab order.
                ScriptSql += "WHERE TpDriver = '01' "
                ScriptSql += "AND PathImport <> '' "
                ScriptSql += "AND TSyncIni <> 0 "
                ScriptSql += "AND TSyncFin <> 0 "
                ScriptSql += "ORDER BY JTab"

                Using MSSQL_Command As New SqlCommand(ScriptSql, MSSQL_Connection)

                    MSSQL_Command.CommandType = CommandType.Text

                    Dim MSSQL_Dr As SqlDataReader

                    MSSQL_Dr = MSSQL_Command.ExecuteReader

                    While MSSQL_Dr.Read

                        JTabCellaLavorazione = MSSQL_Dr("JTab").ToString.Trim

                        MacchineOpeDrv04Path = MSSQL_Dr("PathImport").ToString.Trim

                        MacchineOpeDrv04TimerSyncIni = CType(MSSQL_Dr("TSyncIni"), Integer)
                        MacchineOpeDrv04TimerSyncFin = CType(MSSQL_Dr("TSyncFin"), Integer)
                        MacchineOpeDrv04TimerSyncInt = CType(MSSQL_Dr("TSyncInt"), Integer)

                        ' The same HHMMSS packing is used, and this same Date is later stored as
                        ' the row's last-run time.
                        MacchineOpeDrv04TimerSync = DateTime.Now
                        tNow = (MacchineOpeDrv04TimerSync.Hour * 10000) + (MacchineOpeDrv04TimerSync.Minute * 100) + MacchineOpeDrv04TimerSync.Second

                        ' Repeats the query's window filter as a guard.
                        If MacchineOpeDrv04TimerSyncIni = 0 Or MacchineOpeDrv04TimerSyncFin = 0 Then
                            Continue While
                        End If

                        ' The window is inclusive at both ends, exactly as in the Drv02 sync.
                        If tNow < MacchineOpeDrv04TimerSyncIni Then
                            Continue While
                        End If

                        If tNow > MacchineOpeDrv04TimerSyncFin Then
                            Continue While
                        End If

                        ' Uses its own timestamp per Drv04 row, separate from the Drv02 ones.
                        MacchineOpeDrv04TimerLast = MacOpeDrvLastTime(Azienda.MacchinaOpeDrv04Time, JTabCellaLavorazione).Add(New TimeSpan(0, 0, MacchineOpeDrv04TimerSyncInt))

                        If MacchineOpeDrv04TimerSync <= MacchineOpeDrv04TimerLast Then
                            Continue While
                        End If

                        ' Stored before the folder scan, so a scan or insert that throws still
                        ' counts as this row's run.
                        Azienda.MacchinaOpeDrv04Time(JTabCellaLavorazione) = MacchineOpeDrv04TimerSync

                        ' SearchAllSubDirectories visits files at any depth. Every file found is
                        ' passed on in each pass, because nothing here records which files were
                        ' already sent.
                        For Each rowFile As String In My.Computer.FileSystem.GetFiles(MacchineOpeDrv04Path, FileIO.SearchOption.SearchAllSubDirectories)

                            ' With PathImport "C:\Prg" and the file "C:\Prg\A\P1.nc", CodPrg is
                            ' "P1" and NomePrg is "\A\P1.nc". Replace removes every occurrence of
                            ' the path, not just the leading one.
                            Dim rowCodPrg As String = Path.GetFileNameWithoutExtension(rowFile)
                            Dim rowNomePrg As String = rowFile.Replace(MacchineOpeDrv04Path, "")
                            Dim rowFilePrg As String = rowFile

                            ImportMacOpeDrv04File(Azienda, JTabCellaLavorazione, rowCodPrg, rowNomePrg, rowFilePrg)

                        Next

                    End While

                    MSSQL_Dr.Close()

                End Using

            End Using

        Catch ex As Exception
            ' An exception from any folder scan or file insert ends the remaining files and rows
            ' for this company in this pass.
            EventLog.WriteEntry("ImportMacOpeDrv04Sync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Inserts one file record through sp_MacchineOpePrg_Ins, using its own connection. Nothing is
    ''' caught here, so a failure ends the caller's loops through its Catch.
    ''' </summary>
    Private Sub ImportMacOpeDrv04File(ByRef Azienda As GoAzienda, ByVal JMacOpe As String, ByVal CodPrg As String, ByVal NomePrg As String, ByVal FilePrg As String)
        Using sqlConnection1 As New SqlConnection(Azienda.ConnectionStringAzienda)
            sqlConnection1.Open()
            Using sqlCommand1 As New SqlCommand("sp_MacchineOpePrg_Ins", sqlConnection1)
                sqlCommand1.CommandType = CommandType.StoredProcedure
                sqlCommand1.CommandTimeout = Azienda.CommandTimeout

                With sqlCommand1

                    .Parameters.Add("JTab", SqlDbType.VarChar, 6)
                    .Parameters("JTab").Direction = ParameterDirection.Input
                    .Parameters("JTab").Value = JMacOpe

                    .Parameters.Add("CodPrg", SqlDbType.VarChar, 30)
                    .Parameters("CodPrg").Direction = ParameterDirection.Input
                    .Parameters("CodPrg").Value = CodPrg

                    .Parameters.Add("NomePrg", SqlDbType.VarChar, 50)
                    .Parameters("NomePrg").Direction = ParameterDirection.Input
                    .Parameters("NomePrg").Value = NomePrg

                    .Parameters.Add("FilePrg", SqlDbType.VarChar, 150)
                    .Parameters("FilePrg").Direction = ParameterDirection.Input
                    .Parameters("FilePrg").Value = FilePrg

                    .ExecuteNonQuery()

                End With

            End Using

        End Using

    End Sub

End Class
