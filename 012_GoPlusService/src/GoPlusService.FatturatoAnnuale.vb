' Builds and mails yearly customer turnover reports for one company database. Each method reads
' its mail settings through sp_MailService_Key and stops when no recipient is set. It then fills
' temporary statistics with sp_StatGU001_Crea, keyed by the host id, which also returns the
' closing dates of the current and comparison periods. A GoMailReport is set up with columns and
' grouped headers, filled into an Excel file in the temp folder by sp_StatGU001_Key queries chosen
' by job number, and sent with MailSend. The temporary statistics are dropped with
' sp_StatGU001_Del in a Finally block, and errors go to the event log instead of reaching the
' caller.
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Sends two mails from a single build of the temporary statistics. The first is a volume
    ''' report (job 1) and the second a value report (job 2). Each has an HTML table and an Excel
    ''' attachment comparing the current period with the comparison period, per customer and per
    ''' department.
    ''' </summary>
    Private Sub MailPrisaViaReportFatturatoAnnualeClientiVolumeValore(ByRef Azienda As GoAzienda)
        ' The outer Try catches every exception and writes it to the event log, so a failing
        ' company never throws back to the caller.
        Try
            ' Selects which MailService row supplies the recipients and the ReportFM flag for this
            ' report.
            Dim ServiceId As Short = GoServiceId.PrisaViaReportFatturatoAnnualeClientiVolumeValore

            Dim sMailSmtpUser As String = ""
            Dim sMailTo As String = ""
            Dim sMailObj As String = ""
            Dim sMailMsg As String = ""
            Dim sPathFileExcel As String = ""
            Dim sKey As String = ""
            Dim Job As Short = 0
            Dim bReportFM As Boolean = False
            Dim sDimension As String = ""
            Dim sFunQty As String = ""
            Dim sFunVal As String = ""
            Dim sFunTotVal As String = ""
            Dim sFunVariation As String = ""
            Dim sQtaAtt As String = ""

            ' The same HostId keys the temporary data created, the report queries and the final
            ' delete, so all three see the same rows.
            Dim HostId As String = GetHostId(Azienda)

            ' LEGGO LE INFORMAZIONI PER LA GESTIONE DELL'INVIO MAIL DA
            ' TABELLA "MailService"
            Using cnMailService As SqlConnection = New SqlConnection(Azienda.ConnectionStringAzienda)
                cnMailService.Open()
                Using cmMailService As New SqlCommand("sp_MailService_Key", cnMailService)
                    cmMailService.CommandType = CommandType.StoredProcedure
                    cmMailService.CommandTimeout = Azienda.CommandTimeout
                    With cmMailService.Parameters
                        .Add("ServiceId", SqlDbType.SmallInt)
                        .Item("ServiceId").Direction = ParameterDirection.Input
                        .Item("ServiceId").Value = ServiceId
                    End With
                    ' Only the first row is read. When there is none, every field stays empty and
                    ' the method ends at the recipient check below, before any temporary data
                    ' exists.
                    Dim drService As SqlDataReader = cmMailService.ExecuteReader()

                    ' POPOLO I CAMPI
                    If drService.Read Then
                        sMailSmtpUser = drService.Item("MailSmtpUser").ToString.Trim
                        sMailTo = drService.Item("MailTo").ToString.Trim
                        sMailObj = drService.Item("MailObj").ToString.Trim
                        sMailMsg = drService.Item("MailMsg").ToString.Trim
                        ' CType on a NULL ReportFM throws InvalidCastException, which the outer
                        ' Catch logs, and no mail is sent.
                        bReportFM = CType(drService.Item("ReportFM"), Boolean)
                    End If
                    drService.Close()

                End Using
            End Using

            ' NON ELABORO SERVIZI CON TUTTI I CAMPI VUOTI
            If sMailTo = "" Then Exit Sub

            ' Index 0 labels the total group; indexes 1 to 5 label the department groups whose
            ' columns use the suffixes 1 to 5 in the loops below.
            Dim ProdottoArray() As String = New String() {"TOTALE", "AFFILATURA", "PRODUZIONE", "PRODUZIONE DIAMANTE", "VENDITA", "RIVESTIMENTI"}
            Dim nDDocAttFin As Integer = 0
            Dim nDDocPerFin As Integer = 0

            ' The Finally is entered before sp_StatGU001_Crea runs, so the delete procedure is
            ' called even when the creation itself fails.
            Try
            ' CREO LE TEMPORANEE
            Using cnStatGU001 As SqlConnection = New SqlConnection(Azienda.ConnectionStringAzienda)
                cnStatGU001.Open()
                Using cmStatGU001 As SqlCommand = New SqlCommand("sp_StatGU001_Crea", cnStatGU001)
                    cmStatGU001.CommandType = CommandType.StoredProcedure
                    cmStatGU001.CommandTimeout = Azienda.CommandTimeout
                    With cmStatGU001.Parameters
                        .Add("HostId", SqlDbType.Char, 12)
                        .Item("HostId").Direction = ParameterDirection.Input
                        .Item("HostId").Value = HostId
                        .Add("ReportFM", SqlDbType.Bit)
                        .Item("ReportFM").Direction = ParameterDirection.Input
                        .Item("ReportFM").Value = bReportFM
                        .Add("DDocAttFin", SqlDbType.Int)
                        ' DDocAttFin and DDocPerFin come back as the closing dates of the current
                        ' and comparison periods and are used for the mail title and the column
                        ' captions. DDocPreFin is read but not used by the reports.
                        .Item("DDocAttFin").Direction = ParameterDirection.Output
                        .Add("DDocPerFin", SqlDbType.Int)
                        .Item("DDocPerFin").Direction = ParameterDirection.Output
                        .Add("DDocPreFin", SqlDbType.Int)
                        .Item("DDocPreFin").Direction = ParameterDirection.Output
                    End With
                    cmStatGU001.ExecuteNonQuery()
                    ' CInt throws if the procedure leaves an output NULL, ending the run through
                    ' the Finally and the outer Catch.
                    nDDocAttFin = CInt(cmStatGU001.Parameters("DDocAttFin").Value)
                    nDDocPerFin = CInt(cmStatGU001.Parameters("DDocPerFin").Value)
                    Dim nDDocPreFin As Integer = CInt(cmStatGU001.Parameters("DDocPreFin").Value)
                End Using
            End Using

            Dim nAnno As Short = 0

            sKey = "FatturatoAnnualeClientiVolume"
            Job = 1

            Dim clsReport As New GoMailReport.GoMailReport
            ' The year of the current closing date goes into the subject together with the year
            ' before it, shown as "N/N-1".
            nAnno = clsReport.GoDataToAnno(nDDocAttFin)

            sMailObj = "YTD per cliente/reparto a volume - Anno " & nAnno.ToString & "/" & (nAnno - 1).ToString & " - Data " & clsReport.GoDataToText(nDDocAttFin)
            sMailMsg = sMailObj

            sPathFileExcel = ""

            With clsReport

                ' The report is given the service connection string plus the company database
                ' name, while the statistics commands use the company connection string.
                .ConnectionString = m_ConnectionString
                .DataBaseName = Azienda.NomeDb
                .Title = sMailObj
                .Message = sMailMsg
                .TableWidth = "1500px"
                .ReportTotalFirstRow = True
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("JConto", "Codice", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", True, "", False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Ragione sociale", "40", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "TOTALE FATTURATO A VOLUME", 0))

                ' The span of 2 covers the JConto and RagSoc columns just added.
                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader("CLIENTE", 2))

                ' The total group's two value columns carry sum formulas over the five
                ' departments. For example, departments at 10, 20, 0, 5 and 15 give QtAtt0 = 50.
                sFunQty = "[QtAtt1]+[QtAtt2]+[QtAtt3]+[QtAtt4]+[QtAtt5]"
                sFunVal = "[QtPer1]+[QtPer2]+[QtPer3]+[QtPer4]+[QtPer5]"
                ' Percent change of the total, with IFERROR turning a division error into 0. For
                ' example, QtAtt0 = 120 and QtPer0 = 100 give (1.2 - 1) * 100 = 20; QtPer0 = 0
                ' gives 0.
                sFunVariation = "IFERROR((([QtAtt0]/[QtPer0])-1)*100,0)"
                ' Absolute change of the total. For example, 120 - 100 = 20.
                sFunTotVal = "[QtAtt0]-[QtPer0]"

                ' The current and comparison columns are captioned with their closing dates, so
                ' the header shows which period each column holds.
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("QtAtt0", clsReport.GoDataToText(nDDocAttFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, sFunQty, True, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("QtPer0", clsReport.GoDataToText(nDDocPerFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, sFunVal, True, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerQtPer0", "%", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), False, "", "", False, sFunVariation, False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("DeltaQtPer0", "Delta", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, sFunTotVal, False, "", 0))
                ' The span of 4 matches the four total columns added just before. Keep the two in
                ' step if columns are added or removed.
                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader(ProdottoArray(0), 4))

                ' Each pass adds the current, comparison, percent and delta columns for one
                ' department and a 4-wide header named from ProdottoArray(i). Here sFunQty holds
                ' the percent formula and sFunVal holds the delta. For example, i = 3 gives
                ' "IFERROR((([QtAtt3]/[QtPer3])-1)*100,0)" and "[QtAtt3]-[QtPer3]".
                For i As Short = 1 To 5
                    sQtaAtt = i.ToString
                    sFunQty = "IFERROR((([QtAtt" & sQtaAtt & "]/[QtPer" & sQtaAtt & "])-1)*100,0)"
                    sFunVal = "[QtAtt" & sQtaAtt & "]-[QtPer" & sQtaAtt & "]"
                    ' The department value columns get an empty formula, so their numbers come
                    ' straight from the query result.
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("QtAtt" & sQtaAtt, clsReport.GoDataToText(nDDocAttFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, "", True, "", 0))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("QtPer" & sQtaAtt, clsReport.GoDataToText(nDDocPerFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, "", True, "", 0))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerQtPer" & sQtaAtt, "%", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), False, "", "", False, sFunQty, False, "", 0))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("DeltaQtPer" & sQtaAtt, "Delta", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, sFunVal, False, "", 0))
                    .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader(ProdottoArray(i), 4))
                Next

                ' Excel
                sPathFileExcel = IO.Path.Combine(Path.GetTempPath, sKey & ".xlsx")
                ' The file name depends only on sKey, so each run writes the same path in the temp
                ' folder and deletes it after mailing.
                .ReportExcelOpen(sPathFileExcel)
                ' On any failure while filling the sheet, the workbook is closed and the file
                ' deleted before rethrowing. The rethrow lets the Finally drop the temporary data
                ' and the outer Catch log the error.
                Try
                .ReportExcelCreateSheet(1, "")
                ' Single quotes in HostId are doubled so the value stays inside its string
                ' literal. Job 1 selects the volume dataset from the temporary statistics.
                .Query = "sp_StatGU001_Key '" & Replace(HostId, "'", "''") & "', " & Job.ToString
                .ReportExcelExecuteQuery()
                Catch
                    .ReportExcelClose()
                    File.Delete(sPathFileExcel)
                    Throw
                End Try
                ' The workbook is closed before the file is attached and then deleted.
                .ReportExcelClose()

            End With

            ' The HTML table becomes the mail body and the Excel file the attachment, both sent to
            ' the recipients read from MailService.
            MailSend(Azienda, sMailSmtpUser, "", sMailTo, "", "", sMailObj, clsReport.HtmlText, sPathFileExcel, "", 0)
            clsReport = Nothing

            ' Removes the attachment only after MailSend has returned.
            File.Delete(sPathFileExcel)

            ' The value report reuses the temporary data built once above. It is deleted after
            ' both mails have been sent, or when the run fails.
            sKey = "FatturatoAnnualeClientiValore"
            ' Job 2 selects the value dataset from the same temporary rows built for job 1.
            Job = 2

            ' A fresh report object is used because the volume columns were added to the previous
            ' one.
            clsReport = New GoMailReport.GoMailReport
            nAnno = clsReport.GoDataToAnno(nDDocAttFin)

            sMailObj = "YTD per cliente/reparto a valore - Anno " & nAnno.ToString & "/" & (nAnno - 1).ToString & " - Data " & clsReport.GoDataToText(nDDocAttFin)
            sMailMsg = sMailObj
            sPathFileExcel = ""

            With clsReport

                .ConnectionString = m_ConnectionString
                .DataBaseName = Azienda.NomeDb
                .Title = sMailObj
                .Message = sMailMsg
                .TableWidth = "1500px"
                .ReportTotalFirstRow = True
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("JConto", "Codice", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", True, "", False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Ragione sociale", "40", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "TOTALE FATTURATO A VALORE", 0))
                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader("CLIENTE", 2))

                ' Same total layout as the volume report, but over the Val columns. For example,
                ' department values 100, 200, 300, 0 and 400 give ValAtt0 = 1000.
                sFunQty = "[ValAtt1]+[ValAtt2]+[ValAtt3]+[ValAtt4]+[ValAtt5]"
                sFunVal = "[ValPer1]+[ValPer2]+[ValPer3]+[ValPer4]+[ValPer5]"
                sFunVariation = "IFERROR((([ValAtt0]/[ValPer0])-1)*100,0)"
                sFunTotVal = "[ValAtt0]-[ValPer0]"

                .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValAtt0", clsReport.GoDataToText(nDDocAttFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, sFunQty, True, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValPer0", clsReport.GoDataToText(nDDocPerFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, sFunVal, True, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerValPer0", "%", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), False, "", "", False, sFunVariation, False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("DeltaValPer0", "Delta", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, sFunTotVal, False, "", 0))
                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader(ProdottoArray(0), 4))

                For i As Short = 1 To 5
                    sQtaAtt = i.ToString
                    sFunQty = "IFERROR((([ValAtt" & sQtaAtt & "]/[ValPer" & sQtaAtt & "])-1)*100,0)"
                    sFunVal = "[ValAtt" & sQtaAtt & "]-[ValPer" & sQtaAtt & "]"
                    ' Each department's share of the current total. For example, ValAtt1 = 250 and
                    ' ValAtt0 = 1000 give 25; a zero total gives 0 through IFERROR.
                    sFunVariation = "IFERROR([ValAtt" & sQtaAtt & "]/[ValAtt0]*100,0)"
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValAtt" & sQtaAtt, clsReport.GoDataToText(nDDocAttFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, "", True, "", 0))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValPer" & sQtaAtt, clsReport.GoDataToText(nDDocPerFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, "", True, "", 0))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerValPer" & sQtaAtt, "%", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), False, "", "", False, sFunQty, False, "", 0))
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("DeltaValPer" & sQtaAtt, "Delta", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, sFunVal, False, "", 0))
                    ' This fifth column is why the department header below spans 5 here, instead
                    ' of 4 as in the volume report.
                    .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerIncTot" & sQtaAtt, "% Inc.", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), False, "", "", False, sFunVariation, False, "", 0))
                    .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader(ProdottoArray(i), 5))
                Next

                ' Excel
                sPathFileExcel = IO.Path.Combine(Path.GetTempPath, sKey & ".xlsx")
                .ReportExcelOpen(sPathFileExcel)
                Try
                .ReportExcelCreateSheet(1, "")
                ' Same escaping as the volume query; only the job number differs.
                .Query = "sp_StatGU001_Key '" & Replace(HostId, "'", "''") & "', " & Job.ToString
                .ReportExcelExecuteQuery()
                Catch
                    .ReportExcelClose()
                    File.Delete(sPathFileExcel)
                    Throw
                End Try
                .ReportExcelClose()

            End With

            ' Sent as a separate mail with its own subject and attachment.
            MailSend(Azienda, sMailSmtpUser, "", sMailTo, "", "", sMailObj, clsReport.HtmlText, sPathFileExcel, "", 0)
            clsReport = Nothing

            File.Delete(sPathFileExcel)

            Finally
            ' CANCELLO LE TEMPORANEE
            Using cnStatGU001 As SqlConnection = New SqlConnection(Azienda.ConnectionStringAzienda)
                cnStatGU001.Open()
                ' Drops the temporary rows for this HostId. If this call throws, its exception
                ' replaces any earlier one and is what the outer Catch logs.
                Using cmStatGU001 As SqlCommand = New SqlCommand("sp_StatGU001_Del", cnStatGU001)
                    cmStatGU001.CommandType = CommandType.StoredProcedure
                    cmStatGU001.CommandTimeout = Azienda.CommandTimeout
                    With cmStatGU001.Parameters
                        .Add("HostId", SqlDbType.Char, 12)
                        .Item("HostId").Direction = ParameterDirection.Input
                        .Item("HostId").Value = HostId
                    End With
                    cmStatGU001.ExecuteNonQuery()
                End Using
            End Using
            End Try

            ' Success is logged only when m_Debug is set; failures are always logged below.
            If (m_Debug = True) Then EventLog.WriteEntry("MailPrisaViaFatturatoAnnualeClientiVolumeValore (" & Azienda.NomeDb & ") - OK")
        Catch ex As Exception
            ' Only the exception message is recorded, together with the database name.
            EventLog.WriteEntry("MailPrisaViaFatturatoAnnualeClientiVolumeValore (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one mail whose Excel attachment holds four sheets, filled by jobs 3 to 6 from a single
    ''' build of the temporary statistics. The HTML part uses the client and turnover columns set up
    ''' here.
    ''' </summary>
    Private Sub MailPrisaViaReportAnalisiFatturatoAnnualeClienti(ByRef Azienda As GoAzienda)
        ' As in the volume/value method, every exception ends up in the event log rather than with
        ' the caller.
        Try
            Dim ServiceId As Short = GoServiceId.PrisaViaReportAnalisiFatturatoAnnualeClienti

            Dim sMailSmtpUser As String = ""
            Dim sMailTo As String = ""
            Dim sMailObj As String = ""
            Dim sMailMsg As String = ""
            Dim sPathFileExcel As String = ""
            Dim sKey As String = ""
            Dim Job As Short = 0
            Dim bReportFM As Boolean = False
            Dim sDimension As String = ""
            Dim sFunQty As String = ""
            Dim sFunTotVal As String = ""
            Dim sQtaAtt As String = ""
            Dim sLabel As String = ""

            ' Keys the temporary data, the four sheet queries and the final delete.
            Dim HostId As String = GetHostId(Azienda)

            ' LEGGO LE INFORMAZIONI PER LA GESTIONE DELL'INVIO MAIL DA
            ' TABELLA "MailService"
            Using cnMailService As SqlConnection = New SqlConnection(Azienda.ConnectionStringAzienda)
                cnMailService.Open()
                Using cmMailService As New SqlCommand("sp_MailService_Key", cnMailService)
                    cmMailService.CommandType = CommandType.StoredProcedure
                    cmMailService.CommandTimeout = Azienda.CommandTimeout
                    With cmMailService.Parameters
                        .Add("ServiceId", SqlDbType.SmallInt)
                        .Item("ServiceId").Direction = ParameterDirection.Input
                        .Item("ServiceId").Value = ServiceId
                    End With
                    Dim drService As SqlDataReader = cmMailService.ExecuteReader()

                    ' POPOLO I CAMPI
                    If drService.Read Then
                        sMailSmtpUser = drService.Item("MailSmtpUser").ToString.Trim
                        sMailTo = drService.Item("MailTo").ToString.Trim
                        sMailObj = drService.Item("MailObj").ToString.Trim
                        sMailMsg = drService.Item("MailMsg").ToString.Trim
                        ' A NULL ReportFM makes CType throw, and the outer Catch logs it.
                        bReportFM = CType(drService.Item("ReportFM"), Boolean)
                    End If
                    drService.Close()

                End Using
            End Using

            ' NON ELABORO SERVIZI CON TUTTI I CAMPI VUOTI
            If sMailTo = "" Then Exit Sub

            Dim ProdottoArray() As String = New String() {"TOTALE", "AFFILATURA", "PRODUZIONE", "PRODUZIONE DIAMANTE", "VENDITA", "RIVESTIMENTI"}
            Dim nDDocAttFin As Integer = 0
            Dim nDDocPerFin As Integer = 0

            ' Entered before creation, so sp_StatGU001_Del runs even if sp_StatGU001_Crea fails.
            Try
            ' CREO LE TEMPORANEE
            Using cnStatGU001 As SqlConnection = New SqlConnection(Azienda.ConnectionStringAzienda)
                cnStatGU001.Open()
                Using cmStatGU001 As SqlCommand = New SqlCommand("sp_StatGU001_Crea", cnStatGU001)
                    cmStatGU001.CommandType = CommandType.StoredProcedure
                    cmStatGU001.CommandTimeout = Azienda.CommandTimeout
                    With cmStatGU001.Parameters
                        .Add("HostId", SqlDbType.Char, 12)
                        .Item("HostId").Direction = ParameterDirection.Input
                        .Item("HostId").Value = HostId
                        .Add("ReportFM", SqlDbType.Bit)
                        .Item("ReportFM").Direction = ParameterDirection.Input
                        .Item("ReportFM").Value = bReportFM
                        .Add("DDocAttFin", SqlDbType.Int)
                        .Item("DDocAttFin").Direction = ParameterDirection.Output
                        .Add("DDocPerFin", SqlDbType.Int)
                        .Item("DDocPerFin").Direction = ParameterDirection.Output
                        .Add("DDocPreFin", SqlDbType.Int)
                        .Item("DDocPreFin").Direction = ParameterDirection.Output
                    End With
                    cmStatGU001.ExecuteNonQuery()
                    ' Only the two closing dates are used; a NULL output makes CInt throw.
                    nDDocAttFin = CInt(cmStatGU001.Parameters("DDocAttFin").Value)
                    nDDocPerFin = CInt(cmStatGU001.Parameters("DDocPerFin").Value)
                    Dim nDDocPreFin As Integer = CInt(cmStatGU001.Parameters("DDocPreFin").Value)
                End Using
            End Using

            Dim nAnno As Short = 0

            sKey = "AnalisiFatturatoAnnualeClienti"
            ' Base job number; the sheet loop adds 0 to 3 to it, so jobs 3, 4, 5 and 6 are
            ' queried.
            Job = 3

            Dim clsReport As New GoMailReport.GoMailReport
            nAnno = clsReport.GoDataToAnno(nDDocAttFin)

            ' The subject carries the current year, the previous year and the current closing date
            ' as text.
            sMailObj = "Incremento/Decremento - Anno " & nAnno.ToString & "/" & (nAnno - 1).ToString & " - Data " & clsReport.GoDataToText(nDDocAttFin)
            sMailMsg = sMailObj

            sPathFileExcel = ""

            With clsReport

                .ConnectionString = m_ConnectionString
                .DataBaseName = Azienda.NomeDb
                .Title = sMailObj
                .Message = sMailMsg
                .TableWidth = "1500px"
                .ReportTotalFirstRow = True
                ' The customer block has four columns (code, name, city, province), matching the
                ' 4-wide CLIENTE header.
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("JConto", "Codice", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", True, "", False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Ragione sociale", "40", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "TOTALE", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("Citta", "Città", "30", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("Provincia", "Provincia", "10", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))

                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader("CLIENTE", 4))

                ' Percent change and delta of the total value. For example, ValAtt0 = 90 and
                ' ValPer0 = 120 give (0.75 - 1) * 100 = -25 and a delta of -30.
                sFunQty = "IFERROR((([ValAtt0]/[ValPer0])-1)*100,0)"
                sFunTotVal = "[ValAtt0]-[ValPer0]"

                ' The two value columns have no formula, so they come straight from each query
                ' row.
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValAtt0", clsReport.GoDataToText(nDDocAttFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, "", True, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValPer0", clsReport.GoDataToText(nDDocPerFin), "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, "", True, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerValPer0", "%", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), False, "", "", False, sFunQty, False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("DeltaValPer0", "Delta", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, CStr(2), True, "", "", False, sFunTotVal, False, "", 0))
                ' Spans the four turnover columns added just above.
                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader("FATTURATO", 4))

                ' The path is set before the Try so the Catch can delete a partly written file.
                sPathFileExcel = IO.Path.Combine(Path.GetTempPath, sKey & ".xlsx")
                .ReportExcelOpen(sPathFileExcel)
                Try

                ' Each pass builds the query for job Job + i - 1 and a matching sheet name. For
                ' example, i = 2 queries job 4 into the sheet "Decremento fatturato".
                For i As Short = 1 To 4
                    .Query = "sp_StatGU001_Key '" & Replace(HostId, "'", "''") & "', " & (Job + i - 1).ToString
                    Select Case (i)
                        Case 1
                            sLabel = "Incremento fatturato"
                        Case 2
                            sLabel = "Decremento fatturato"
                        Case 3
                            sLabel = "Senza fatturato"
                        Case 4
                            sLabel = "Nuovi clienti"
                    End Select
                    ' The sheet is created before its query runs, so each dataset lands on its own
                    ' sheet, numbered 1 to 4.
                    .ReportExcelCreateSheet(i, sLabel)
                    .ReportExcelExecuteQuery()
                Next
                Catch
                    ' Closes and deletes the file, then rethrows so the temporary data is dropped
                    ' and the error is logged.
                    .ReportExcelClose()
                    File.Delete(sPathFileExcel)
                    Throw
                End Try
                .ReportExcelClose()
            End With

            ' One mail carries all four sheets as a single attachment.
            MailSend(Azienda, sMailSmtpUser, "", sMailTo, "", "", sMailObj, clsReport.HtmlText, sPathFileExcel, "", 0)
            clsReport = Nothing

            ' Deleted only after MailSend returns.
            File.Delete(sPathFileExcel)

            Finally
            ' CANCELLO LE TEMPORANEE
            Using cnStatGU001 As SqlConnection = New SqlConnection(Azienda.ConnectionStringAzienda)
                cnStatGU001.Open()
                ' Removes the temporary rows for this HostId. An exception here replaces any
                ' earlier one and is logged by the outer Catch.
                Using cmStatGU001 As SqlCommand = New SqlCommand("sp_StatGU001_Del", cnStatGU001)
                    cmStatGU001.CommandType = CommandType.StoredProcedure
                    cmStatGU001.CommandTimeout = Azienda.CommandTimeout
                    With cmStatGU001.Parameters
                        .Add("HostId", SqlDbType.Char, 12)
                        .Item("HostId").Direction = ParameterDirection.Input
                        .Item("HostId").Value = HostId
                    End With
                    cmStatGU001.ExecuteNonQuery()
                End Using
            End Using
            End Try

            ' Written only when m_Debug is set.
            If (m_Debug = True) Then EventLog.WriteEntry("MailPrisaViaReportAnalisiFatturatoAnnualeClienti (" & Azienda.NomeDb & ") - OK")
        Catch ex As Exception
            ' Logs the database name and the exception message.
            EventLog.WriteEntry("MailPrisaViaReportAnalisiFatturatoAnnualeClienti (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

End Class
