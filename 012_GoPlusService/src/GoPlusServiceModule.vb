' Builds and mails two annual per-agent turnover reports for one company, one by quantity and one
' by value, from statistics rows that a stored procedure prepares for this host. Mail settings are
' read first from sp_MailService_Key, and when no recipient is configured the run stops before any
' statistics are built. For each report, a GoMailReport is given its columns and formula columns,
' writes one worksheet per row of an agent list into a temporary .xlsx, and then hands its HTML
' and the file to MailSend before the file is deleted. The prepared rows are dropped in a Finally
' block, and any error reaches only the event log.
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Sends two reports from one set of statistics rows: quantity (ReportKey 1), then value
    ''' (ReportKey 2). sp_StatGU002_Crea runs once and both reports read its rows by HostId;
    ''' sp_StatGU002_Del removes them at the end, also when an exception ends the run. Exceptions
    ''' are only written to the event log.
    ''' </summary>
    Private Sub MailPrisaViaReportFatturatoAnnualeAgentiVolumeValore(ByRef Azienda As GoAzienda)
        Try
            ' ServiceId selects which row of the mail service configuration applies to this pair
            ' of reports.
            Dim ServiceId As Short = GoServiceId.PrisaViaReportFatturatoAnnualeAgentiVolumeValore

            Dim Sender As String = ""
            Dim MailTo As String = ""
            Dim Title As String = ""
            Dim Message As String = ""
            Dim FileExcel As String = ""
            Dim FileName As String = ""
            Dim ReportKey As Short = 0
            ' ReportFM is read from configuration and only passed on to sp_StatGU002_Crea, which
            ' decides what it changes.
            Dim ReportFM As Boolean = False

            Dim ColumnName As String = ""
            Dim QtAtt As String = ""
            Dim QtPer As String = ""
            Dim QtPercDelta As String = ""
            Dim QtDelta As String = ""
            Dim SheetName As String = ""
            Dim ColumnHeaders As String()

            '
            ' *** Legge la configurazione della mail di servizio
            '
            Dim HostId As String = GetHostId(Azienda)
            Using adb As New SqlConnection(Azienda.ConnectionStringAzienda)
                adb.Open()
                Using com As New SqlCommand("sp_MailService_Key", adb)
                    com.CommandType = CommandType.StoredProcedure
                    com.CommandTimeout = Azienda.CommandTimeout
                    With com.Parameters
                        .Add("ServiceId", SqlDbType.SmallInt)
                        .Item("ServiceId").Direction = ParameterDirection.Input
                        .Item("ServiceId").Value = ServiceId
                    End With
                    ' Only the first row is read. If the procedure returns none, every setting
                    ' stays empty and the recipient check below ends the sub.
                    Dim rs As SqlDataReader = com.ExecuteReader

                    If rs.Read Then
                        Sender = rs("MailSmtpUser").ToString.Trim
                        MailTo = rs("MailTo").ToString.Trim
                        Title = rs("MailObj").ToString.Trim
                        Message = rs("MailMsg").ToString.Trim
                        ReportFM = rs("ReportFM")
                    End If
                    rs.Close()
                End Using
            End Using

            ' Returning here happens before sp_StatGU002_Crea runs, so sp_StatGU002_Del has
            ' nothing to remove. The inner Try and its Finally begin only after this point.
            If MailTo = "" Then
                Exit Sub
            End If

            ' Index 0 labels the total group and indexes 1 to 5 label the five category groups
            ' built in the loops, so the array must keep six entries in this order.
            ColumnHeaders = {"TOTALE", "AFFILATURA", "PRODUZIONE", "PRODUZIONE DIAMANTE", "VENDITA", "RIVESTIMENTI"}

            Dim DDocAttFin As Integer = 0
            Dim DDocPerFin As Integer = 0
            Dim DDocPreFin As Integer = 0
            ' From here on, the Finally runs sp_StatGU002_Del whether the reports succeed or fail,
            ' including when sp_StatGU002_Crea itself throws.
            Try
            Using adb As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)
                adb.Open()
                ' sp_StatGU002_Crea fills the statistics rows keyed by HostId and returns three
                ' dates as integers. DDocAttFin drives the year and the titles, while DDocPerFin
                ' and DDocPreFin label comparison columns.
                Using com As New SqlClient.SqlCommand("sp_StatGU002_Crea", adb)
                    com.CommandType = CommandType.StoredProcedure
                    com.CommandTimeout = Azienda.CommandTimeout
                    With com.Parameters
                        .Add("HostId", SqlDbType.Char, 12)
                        .Item("HostId").Direction = ParameterDirection.Input
                        .Item("HostId").Value = HostId
                        .Add("ReportFM", SqlDbType.Bit)
                        .Item("ReportFM").Direction = ParameterDirection.Input
                        .Item("ReportFM").Value = ReportFM
                        .Add("DDocAttFin", SqlDbType.Int)
                        .Item("DDocAttFin").Direction = ParameterDirection.Output
                        .Add("DDocPerFin", SqlDbType.Int)
                        .Item("DDocPerFin").Direction = ParameterDirection.Output
                        .Add("DDocPreFin", SqlDbType.Int)
                        .Item("DDocPreFin").Direction = ParameterDirection.Output
                    End With
                    com.ExecuteNonQuery()
                    ' The output values are read only after ExecuteNonQuery returns and are
                    ' assigned to the Integer variables by implicit conversion.
                    DDocAttFin = com.Parameters("DDocAttFin").Value
                    DDocPerFin = com.Parameters("DDocPerFin").Value
                    DDocPreFin = com.Parameters("DDocPreFin").Value
                End Using
            End Using

            Dim Rapp As GoMailReport.GoMailReport
            Dim Anno As Short

            '
            ' *** Fatturato annuale per agente a volume
            '
            Anno = 0
            FileName = "FatturatoAnnualeAgentiVolume"
            ReportKey = 1
            Rapp = New GoMailReport.GoMailReport
            ' The title shows the year and the one before it, so a year of 2024 gives "Anno
            ' 2024/2023", followed by the text form of DDocAttFin.
            Anno = Rapp.GoDataToAnno(DDocAttFin)
            Title = "Fatturato annuale per agente a volume - Anno " & Anno.ToString & "/" & (Anno - 1).ToString & " - Data " & Rapp.GoDataToText(DDocAttFin)
            Message = Title
            FileExcel = ""
            With Rapp
                ' The report object connects through m_ConnectionString and the database name, not
                ' through the company connection string used for the stored procedures here.
                .ConnectionString = m_ConnectionString
                .DataBaseName = Azienda.NomeDb
                .Title = Title
                .Message = Message

                .TableWidth = "1500px"
                .ReportTotalFirstRow = True

                ' The first four columns describe the customer, which is why the "CLIENTE" group
                ' header spans 4.
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("JConto", "Codice", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", True))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Ragione sociale", "40", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "TOTALE"))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("Citta", "Città", "30", GoMailReport.GoMailReportColumn.eVarType.VarString))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("Provincia", "Provincia", "10", GoMailReport.GoMailReportColumn.eVarType.VarString))

                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader("CLIENTE", 4))
                ' The current and previous totals are formulas that add the five category columns,
                ' so adding or removing a category means changing these sums.
                QtAtt = "[QtAtt1]+[QtAtt2]+[QtAtt3]+[QtAtt4]+[QtAtt5]"
                QtPer = "[QtPer1]+[QtPer2]+[QtPer3]+[QtPer4]+[QtPer5]"
                ' This is the percentage change from the previous period. Current 120 and previous
                ' 100 give ((120/100)-1)*100 = 20. A previous value of 0 makes the division fail,
                ' and IFERROR yields 0.
                QtPercDelta = "IFERROR((([QtAtt0]/[QtPer0])-1)*100,0)"
                QtDelta = "[QtAtt0]-[QtPer0]"
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("QtAtt0", Rapp.GoDataToText(DDocAttFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, QtAtt, True))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("QtPer0", Rapp.GoDataToText(DDocPerFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, QtPer, True))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerQtPer0", "%", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, False, "", "", False, QtPercDelta))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("DeltaQtPer0", "Delta", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, QtDelta, False))
                ' Each quantity group has four columns (current, previous, %, delta), which
                ' matches the header span of 4.
                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader(ColumnHeaders(0), 4))

                ' Inside the loop, QtAtt and QtPer are reused to hold the percentage and delta
                ' formulas for category ColumnNum, not the sums set above. The category columns
                ' QtAttN and QtPerN themselves have no formula and take their values from the
                ' query.
                For ColumnNum As Short = 1 To 5
                    ColumnName = ColumnNum.ToString
                    QtAtt = "IFERROR((([QtAtt" & ColumnName & "]/[QtPer" & ColumnName & "])-1)*100,0)"
                    QtPer = "[QtAtt" & ColumnName & "]-[QtPer" & ColumnName & "]"
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("QtAtt" & ColumnName, Rapp.GoDataToText(DDocAttFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, "", True))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("QtPer" & ColumnName, Rapp.GoDataToText(DDocPerFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, "", True))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerQtPer" & ColumnName, "%", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, False, "", "", False, QtAtt, False))
                    ' Unlike the total group, whose delta column is headed "Delta", each category
                    ' delta column is headed with the text form of DDocPreFin.
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("DeltaQtPer" & ColumnName, Rapp.GoDataToText(DDocPreFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, QtPer, False))
                    .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader(ColumnHeaders(ColumnNum), 4))
                Next

                '
                ' *** Estrazione su Excel
                '
                FileExcel = Path.Combine(Path.GetTempPath, FileName & ".xlsx")
                .ReportExcelOpen(FileExcel)
                ' If anything fails while sheets are written, the workbook is closed and the file
                ' deleted before the exception goes on to the outer Finally and Catch, so a failed
                ' report leaves no temp file.
                Try

                Using adb As New SqlConnection(Azienda.ConnectionStringAzienda)
                    adb.Open()
                    Using com As New SqlCommand("sp_StatGU002_Key", adb)
                        com.CommandType = CommandType.StoredProcedure
                        com.CommandTimeout = Azienda.CommandTimeout
                        With com.Parameters
                            .Add("HostId", SqlDbType.Char, 12)
                            .Item("HostId").Direction = ParameterDirection.Input
                            .Item("HostId").Value = HostId
                            .Add("JAgente", SqlDbType.Int)
                            .Item("JAgente").Direction = ParameterDirection.Input
                            ' Called with JAgente -1, the procedure returns the rows that drive
                            ' the workbook. Each row yields one sheet, named from DesAgente, and a
                            ' query for that row's JAgente.
                            .Item("JAgente").Value = -1
                            .Add("ReportKey", SqlDbType.SmallInt)
                            .Item("ReportKey").Direction = ParameterDirection.Input
                            .Item("ReportKey").Value = ReportKey
                        End With
                        Dim rs As SqlDataReader = com.ExecuteReader
                        Dim SheetNumber As Short = 0
                        Do While rs.Read
                            SheetNumber += 1
                            ' An empty agent description gives the sheet name "Assente". Sheets
                            ' are numbered from 1 in the order the reader returns them.
                            SheetName = IIf(String.IsNullOrEmpty(rs("DesAgente")), "Assente", rs("DesAgente"))
                            .ReportExcelCreateSheet(SheetNumber, SheetName)
                            ' The query is built as text for the report object. Single quotes in
                            ' HostId are doubled so the value stays one SQL string literal, while
                            ' JAgente and ReportKey are inserted as numbers.
                            .Query = "sp_StatGU002_Key '" & Replace(HostId, "'", "''") & "', " & rs("JAgente").ToString & ", " & ReportKey.ToString
                            .ReportExcelExecuteQuery()
                        Loop
                        rs.Close()
                    End Using
                End Using
                Catch
                    .ReportExcelClose()
                    File.Delete(FileExcel)
                    Throw
                End Try
                ' The workbook is closed before mailing so that the attached file is complete.
                .ReportExcelClose()
            End With

            ' Rapp.HtmlText becomes the body and FileExcel the attachment. The file is deleted
            ' only after MailSend returns.
            MailSend(Azienda, Sender, "", MailTo, "", "", Title, Rapp.HtmlText, FileExcel, "", 0)

            Rapp = Nothing
            File.Delete(FileExcel)


            '
            ' *** Fatturato annuale per agente a valore
            '
            FileName = "FatturatoAnnualeAgentiValore"
            ' ReportKey 2 makes sp_StatGU002_Key return the value rows. It reuses the same HostId
            ' rows built once above, without calling sp_StatGU002_Crea again.
            ReportKey = 2
            Rapp = New GoMailReport.GoMailReport
            Anno = Rapp.GoDataToAnno(DDocAttFin)
            Title = "Fatturato annuale per agente a valore - Anno " & Anno.ToString & "/" & (Anno - 1).ToString & " - Data " & Rapp.GoDataToText(DDocAttFin)
            Message = Title
            FileExcel = ""
            With Rapp
                .ConnectionString = m_ConnectionString
                .DataBaseName = Azienda.NomeDb
                .Title = Title
                .Message = Message

                .TableWidth = "1500px"
                .ReportTotalFirstRow = True

                .TableColumnAdd(New GoMailReport.GoMailReportColumn("JConto", "Codice", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", True))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Ragione sociale", "40", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "TOTALE"))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("Citta", "Città", "30", GoMailReport.GoMailReportColumn.eVarType.VarString))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("Provincia", "Provincia", "10", GoMailReport.GoMailReportColumn.eVarType.VarString))

                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader("CLIENTE", 4))
                ' This follows the quantity layout but on the Val columns, and the total group
                ' again adds the five categories.
                QtAtt = "[ValAtt1]+[ValAtt2]+[ValAtt3]+[ValAtt4]+[ValAtt5]"
                QtPer = "[ValPer1]+[ValPer2]+[ValPer3]+[ValPer4]+[ValPer5]"
                QtPercDelta = "IFERROR((([ValAtt0]/[ValPer0])-1)*100,0)"
                QtDelta = "[ValAtt0]-[ValPer0]"
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValAtt0", Rapp.GoDataToText(DDocAttFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, QtAtt, True))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValPer0", Rapp.GoDataToText(DDocPerFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, QtPer, True))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerValPer0", "%", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, False, "", "", False, QtPercDelta))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("DeltaValPer0", "Delta", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, QtDelta, False))
                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader(ColumnHeaders(0), 4))
                For ColumnNum As Short = 1 To 5
                    ColumnName = ColumnNum.ToString
                    QtAtt = "IFERROR((([ValAtt" & ColumnName & "]/[ValPer" & ColumnName & "])-1)*100,0)"
                    QtPer = "[ValAtt" & ColumnName & "]-[ValPer" & ColumnName & "]"
                    ' This gives the category's share of the current total. ValAtt2 of 50 against
                    ' ValAtt0 of 200 gives 25, and a total of 0 gives 0 through IFERROR.
                    QtPercDelta = "IFERROR([ValAtt" & ColumnName & "]/[ValAtt0]*100,0)"
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValAtt" & ColumnName, Rapp.GoDataToText(DDocAttFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, "", True))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValPer" & ColumnName, Rapp.GoDataToText(DDocPerFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, "", True))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerValPer" & ColumnName, "%", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, False, "", "", False, QtAtt))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("DeltaValPer" & ColumnName, "Delta", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, QtPer))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerIncTot" & ColumnName, "% Inc.", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, False, "", "", False, QtPercDelta))
                    ' Value category groups have five columns because of the extra "% Inc.", hence
                    ' span 5. The total group above keeps four columns and span 4.
                    .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader(ColumnHeaders(ColumnNum), 5))
                Next

                '
                ' *** Estrazione su Excel
                '
                FileExcel = Path.Combine(Path.GetTempPath, FileName & ".xlsx")
                .ReportExcelOpen(FileExcel)
                ' The cleanup rule is the same as in the first report: close the workbook, delete
                ' the file and rethrow.
                Try

                Using adb As New SqlConnection(Azienda.ConnectionStringAzienda)
                    adb.Open()
                    Using com As New SqlCommand("sp_StatGU002_Key", adb)
                        com.CommandType = CommandType.StoredProcedure
                        com.CommandTimeout = Azienda.CommandTimeout
                        With com.Parameters
                            .Add("HostId", SqlDbType.Char, 12)
                            .Item("HostId").Direction = ParameterDirection.Input
                            .Item("HostId").Value = HostId
                            .Add("JAgente", SqlDbType.Int)
                            .Item("JAgente").Direction = ParameterDirection.Input
                            .Item("JAgente").Value = -1
                            .Add("ReportKey", SqlDbType.SmallInt)
                            .Item("ReportKey").Direction = ParameterDirection.Input
                            .Item("ReportKey").Value = ReportKey
                        End With
                        Dim rs As SqlDataReader = com.ExecuteReader
                        Dim SheetNumber As Short = 0
                        Do While rs.Read
                            SheetNumber += 1
                            SheetName = IIf(String.IsNullOrEmpty(rs("DesAgente")), "Assente", rs("DesAgente"))
                            .ReportExcelCreateSheet(SheetNumber, SheetName)
                            .Query = "sp_StatGU002_Key '" & Replace(HostId, "'", "''") & "', " & rs("JAgente").ToString & ", " & ReportKey.ToString
                            .ReportExcelExecuteQuery()
                        Loop
                        rs.Close()
                    End Using
                End Using
                Catch
                    .ReportExcelClose()
                    File.Delete(FileExcel)
                    Throw
                End Try
                .ReportExcelClose()
            End With

            MailSend(Azienda, Sender, "", MailTo, "", "", Title, Rapp.HtmlText, FileExcel, "", 0)

            Rapp = Nothing
            File.Delete(FileExcel)

            Finally
            '
            ' *** Elimina la tabella temporanea
            '
            Using adb As New SqlConnection(Azienda.ConnectionStringAzienda)
                ' This runs in the Finally, so the rows are removed after both reports or after
                ' whichever step failed. If this call throws too, its exception replaces the
                ' earlier one and reaches the outer Catch.
                adb.Open()
                Using com As New SqlClient.SqlCommand("sp_StatGU002_Del", adb)
                    com.CommandType = CommandType.StoredProcedure
                    com.CommandTimeout = Azienda.CommandTimeout
                    With com.Parameters
                        .Add("HostId", SqlDbType.Char, 12)
                        .Item("HostId").Direction = ParameterDirection.Input
                        .Item("HostId").Value = HostId
                    End With
                    com.ExecuteNonQuery()
                End Using
            End Using
            End Try

            ' This is reached only when both reports and the cleanup finish without an exception,
            ' and the success entry is written only in debug mode.
            If m_Debug = True Then
                EventLog.WriteEntry("MailPrisaViaReportFatturatoAnnualeAgentiVolumeValore (" & Azienda.NomeDb & ") - OK")
            End If
        Catch ex As Exception
            ' Only the database name and the exception message are logged. Nothing is rethrown, so
            ' the caller never sees the failure.
            EventLog.WriteEntry("MailPrisaViaReportFatturatoAnnualeAgentiVolumeValore (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

End Class
