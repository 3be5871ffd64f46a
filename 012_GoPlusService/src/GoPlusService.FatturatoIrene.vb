' Builds and emails two Excel workbooks of yearly comparison statistics, one by quantity and one
' by value, for a single company database. Mail settings are read for one service id, and the run
' stops early when no recipient is configured. Otherwise sp_StatGU003_Crea prepares statistics
' rows keyed by the host id and returns the reference date. Each workbook gets one sheet per
' month, with a subtotal per class and a sheet total, and is sent as an attachment and then
' deleted. A Finally block always calls sp_StatGU003_Del for the same host id, and any exception
' ends in an event-log entry instead of propagating.
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports GoPlusDogane

Imports GoMailReport

Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

#Region "Mail che preparano dei file excel come allegati"

    Private Sub MailPrisaViaReportAnalisiFatturatoIreneVolumeValore(ByRef Azienda As GoAzienda)
        'Elabora la mail 
        Try
            ' The service id selects which row of mail settings sp_MailService_Key returns: sender
            ' account, recipients, subject, message and the ReportFM flag.
            Dim nMailService As Int16 = GoServiceId.PrisaViaReportAnalisiFatturatoIreneVolumeValore
            Dim sMailSmtpUser As String = ""
            Dim sMailTo As String = ""
            Dim sMailObj As String = ""
            Dim sMailMsg As String = ""
            Dim sReportFileName As String = ""
            Dim sReportName As String = ""
            Dim bMailReportFM As Boolean = False
            Dim sReportQueryCol1 As String = ""
            Dim sReportQueryCol2 As String = ""
            Dim sReportQueryCol3 As String = ""
            Dim sReportQueryCol4 As String = ""
            Dim sReportQueryCol5 As String = ""
            Dim sReportQueryCol6 As String = ""

            ' HostId is the key shared by sp_StatGU003_Crea, sp_StatGU003_Key and
            ' sp_StatGU003_Del, so all three calls work on the same set of statistics rows.
            Dim HostId As String = GetHostId(Azienda)

            'Query per i parametri
            Using myConnStat As SqlConnection = New SqlConnection(Azienda.ConnectionStringAzienda)
                myConnStat.Open()
                Using myCmdStat As SqlCommand = New SqlCommand("sp_MailService_Key", myConnStat)
                    myCmdStat.CommandType = CommandType.StoredProcedure
                    myCmdStat.CommandTimeout = Azienda.CommandTimeout
                    With myCmdStat.Parameters
                        .Add("ServiceId", SqlDbType.SmallInt)
                        .Item("ServiceId").Direction = ParameterDirection.Input
                        .Item("ServiceId").Value = nMailService
                    End With
                    Dim myReadStat As SqlDataReader = myCmdStat.ExecuteReader()
                    ' Only the first row is read; with no row every setting keeps its empty
                    ' default, so the check on sMailTo below ends the run.
                    If myReadStat.Read Then
                        sMailSmtpUser = myReadStat("MailSmtpUser").ToString.Trim
                        sMailTo = myReadStat("MailTo").ToString.Trim
                        sMailObj = myReadStat("MailObj").ToString.Trim
                        sMailMsg = myReadStat("MailMsg").ToString.Trim
                        ' ReportFM is not used locally; it is passed to sp_StatGU003_Crea when the
                        ' statistics are built.
                        bMailReportFM = myReadStat("ReportFM")
                    End If
                    myReadStat.Close()
                End Using
            End Using

            ' The exit comes before the statistics are created and before the Try/Finally, so no
            ' rows exist and no cleanup call is needed.
            If sMailTo = "" Then Exit Sub

            ' One variable serves both reports, but a new instance is created for each, so the
            ' quantity columns never carry over into the value report.
            Dim myReportGoMailReport As GoMailReport.GoMailReport

            'Create temp table in SQL con i dati delle statistiche
            Dim nReportDate As Integer = 0
            ' From here on, the Finally block removes the statistics rows for HostId whether both
            ' mails go out or either report fails.
            Try
            Using myConnStat As SqlConnection = New SqlConnection(Azienda.ConnectionStringAzienda)
                myConnStat.Open()
                Using myCmdStat As SqlCommand = New SqlCommand("sp_StatGU003_Crea", myConnStat)
                    myCmdStat.CommandType = CommandType.StoredProcedure
                    myCmdStat.CommandTimeout = Azienda.CommandTimeout
                    With myCmdStat.Parameters
                        .Add("HostId", SqlDbType.Char, 12)
                        .Item("HostId").Direction = ParameterDirection.Input
                        .Item("HostId").Value = HostId
                        .Add("ReportFM", SqlDbType.Bit)
                        .Item("ReportFM").Direction = ParameterDirection.Input
                        .Item("ReportFM").Value = bMailReportFM
                        .Add("DDocAttFin", SqlDbType.Int)
                        .Item("DDocAttFin").Direction = ParameterDirection.Output
                        .Add("DDocPerFin", SqlDbType.Int)
                        .Item("DDocPerFin").Direction = ParameterDirection.Output
                        .Add("DDocPreFin", SqlDbType.Int)
                        .Item("DDocPreFin").Direction = ParameterDirection.Output
                    End With
                    myCmdStat.ExecuteNonQuery()
                    ' DDocAttFin is the date the reports are built around; GoDataToAnno and
                    ' GoDataToText decode it for the subject and the column titles.
                    nReportDate = CInt(myCmdStat.Parameters("DDocAttFin").Value)
                    Dim nDDocPerFin As Integer = CInt(myCmdStat.Parameters("DDocPerFin").Value)
                    Dim nDDocPreFin As Integer = CInt(myCmdStat.Parameters("DDocPreFin").Value)
                End Using
            End Using


            'Costruisce il report ANALISI FATTURATO IRENE a volume 
            '--------------------------------------------------------
            Dim nReportYear As Int16 = 0

            ' The report name becomes the attachment file name in the temp folder, so the two
            ' reports use different files.
            sReportName = "AnalisiFatturatoIreneVolume"
            myReportGoMailReport = New GoMailReport.GoMailReport
            nReportYear = myReportGoMailReport.GoDataToAnno(nReportDate)
            ' The subject is rebuilt here and replaces the MailObj loaded from the settings; for a
            ' decoded year Y it reads "Anno Y/Y-1". The message body is then set to the same text.
            sMailObj = "Analisi Fatturato Irene a volume - Anno " & nReportYear.ToString & "/" & (nReportYear - 1).ToString & " - Data " & myReportGoMailReport.GoDataToText(nReportDate)
            sMailMsg = sMailObj
            sReportFileName = ""

            With myReportGoMailReport
                ' The report object gets the service connection string plus the company database
                ' name because it runs each .Query itself; the class list below is read through
                ' the company connection string.
                .ConnectionString = m_ConnectionString
                .DataBaseName = Azienda.NomeDb
                .Title = sMailObj
                .Message = sMailMsg
                .TableWidth = "1500px"
                .ReportTotalFirstRow = False

                'Intestazione delle colonne
                .TableColumnAdd(New GoMailReportColumn("JGruppo", "Gruppo", "10"))
                .TableColumnAdd(New GoMailReportColumn("DesGruppo", "Descrizione gruppo", "40"))
                ' Group header spans are 2, 5 and 5, which adds up to the twelve columns added in
                ' this block; adding or removing a column means changing a span.
                .TableColumnHeaderAdd(New GoMailReportColumnHeader("GRUPPO MERCEOLOGICO", 2))

                'Colonne calcolate
                sReportQueryCol1 = "IFERROR((([QtAtt]/[QtPre])-1)*100,0)"
                sReportQueryCol2 = "[QtAtt]-[QtPre]"
                ' The incidence divides the row by the [TS.QtAtt] figure; with QtAtt 120 against
                ' 600 there it gives 20.
                sReportQueryCol3 = "IFERROR(([QtAtt]/[TS.QtAtt])*100,0)"

                sReportQueryCol4 = "IFERROR((([QtAttPer]/[QtPrePer])-1)*100,0)"
                sReportQueryCol5 = "[QtAttPer]-[QtPrePer]"
                sReportQueryCol6 = "IFERROR(([QtAttPer]/[TS.QtAttPer])*100,0)"

                ' QtAtt and QtPre get empty titles here because the loop sets them for each month
                ' before that month's sheet is created.
                .TableColumnAdd(New GoMailReportColumn("QtAtt", "", "", GoMailReportColumn.eVarType.VarNumeric, 2, True, , , , , True))
                .TableColumnAdd(New GoMailReportColumn("QtPre", "", "", GoMailReportColumn.eVarType.VarNumeric, 2, True, , , , , True))
                .TableColumnAdd(New GoMailReportColumn("PerAttPre", "%", "10", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol1))
                .TableColumnAdd(New GoMailReportColumn("DeltaAttPre", "Delta", "", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol2))
                .TableColumnAdd(New GoMailReportColumn("IncRepPre", "% Incidenza", "10", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol3))

                ' This header covers the five monthly columns just added: two quantities and three
                ' derived figures.
                .TableColumnHeaderAdd(New GoMailReportColumnHeader("FATTURATO MENSILE", 5))

                ' The Per columns hold the running figures, which the loop titles as
                ' "Progressivo".
                .TableColumnAdd(New GoMailReportColumn("QtAttPer", "", "", GoMailReportColumn.eVarType.VarNumeric, 2, True, , , , , True))
                .TableColumnAdd(New GoMailReportColumn("QtPrePer", "", "", GoMailReportColumn.eVarType.VarNumeric, 2, True, , , , , True))
                .TableColumnAdd(New GoMailReportColumn("PerAttPrePer", "%", "10", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol4))
                .TableColumnAdd(New GoMailReportColumn("DeltaAttPrePer", "Delta", "", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol5))
                .TableColumnAdd(New GoMailReportColumn("IncRepPrePer", "% Incidenza", "10", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol6))

                .TableColumnHeaderAdd(New GoMailReportColumnHeader("FATTURATO PROGRESSIVO", 5))


                'Nome dell'allegato 
                sReportFileName = System.IO.Path.Combine(System.IO.Path.GetTempPath, sReportName & ".xlsx")

                ' The workbook stays open across all twelve sheets and is closed once, either at
                ' the end of the loop or in the Catch below.
                .ReportExcelOpen(sReportFileName)
                Try
                ' One sheet per month, numbered by nMese and named with MonthName, which follows
                ' the current culture.
                For nMese As Int16 = 1 To 12
                    Dim sNomeMese As String = MonthName(nMese)

                    'Nome della colonna con calcoli
                    .TableColumnTitle("QtAtt") = sNomeMese & " " & nReportYear.ToString
                    .TableColumnTitle("QtPre") = sNomeMese & " " & (nReportYear - 1).ToString
                    .TableColumnTitle("QtAttPer") = "Progressivo " & sNomeMese & " " & nReportYear.ToString
                    .TableColumnTitle("QtPrePer") = "Progressivo " & sNomeMese & " " & (nReportYear - 1).ToString

                    .ReportExcelCreateSheet(nMese, sNomeMese)

                    Using myConnStat As SqlConnection = New SqlConnection(Azienda.ConnectionStringAzienda)
                        myConnStat.Open()
                        ' The first call passes an empty JClasse and reads the classes for the
                        ' month. Each class row then drives a second call through .Query that
                        ' fills that class's rows in the sheet.
                        Using myCmdStat As SqlCommand = New SqlCommand("sp_StatGU003_Key", myConnStat)
                            myCmdStat.CommandType = CommandType.StoredProcedure
                            myCmdStat.CommandTimeout = Azienda.CommandTimeout
                            With myCmdStat.Parameters
                                .Add("HostId", SqlDbType.Char, 12)
                                .Item("HostId").Direction = ParameterDirection.Input
                                .Item("HostId").Value = HostId
                                .Add("JClasse", SqlDbType.VarChar, 4)
                                .Item("JClasse").Direction = ParameterDirection.Input
                                .Item("JClasse").Value = ""
                                .Add("Mese", SqlDbType.SmallInt)
                                .Item("Mese").Direction = ParameterDirection.Input
                                .Item("Mese").Value = nMese
                            End With
                            'Legge informazioni
                            Dim myReadStat As SqlDataReader = myCmdStat.ExecuteReader()
                            Dim nTotRec As Int16 = 0
                            While myReadStat.Read
                                nTotRec += 1
                                ' The subtotal label is set before the query runs for that class,
                                ' so each block ends with "TOTALE <class> - <description>".
                                .TableColumnCellSumText("JGruppo") = "TOTALE " & myReadStat("JClasse") & " - " & myReadStat("DesClasse")
                                .TableColumnCellSumTextSpan("JGruppo") = 1
                                ' The procedure call is built as text; single quotes inside HostId
                                ' and JClasse are doubled so each value stays inside its string
                                ' literal, and the month goes in as a bare number.
                                .Query = "sp_StatGU003_Key '" & Replace(HostId, "'", "''") & "', '" & Replace(myReadStat("JClasse").ToString, "'", "''") & "', " & nMese.ToString
                                .ReportExcelExecuteQuery()
                            End While
                            myReadStat.Close()

                            ' After the class blocks, the label is reset to plain "TOTALE" for the
                            ' sheet-level total written with the TotalSheet style.
                            .TableColumnCellSumText("JGruppo") = "TOTALE"
                            .TableColumnCellSumTextSpan("JGruppo") = 1
                            .ReportExcelTotal(GoMailReport.GoMailReport.eExcelTotalStyle.TotalSheet)
                        End Using
                    End Using
                Next

                Catch
                    ' On any failure the workbook is closed, the partial file is deleted and the
                    ' exception is rethrown. This mail is not sent, the Finally cleanup still runs
                    ' and the outer Catch logs the error.
                    .ReportExcelClose()
                    File.Delete(sReportFileName)
                    Throw
                End Try
                ' The normal close comes before MailSend so the attachment is a finished file.
                .ReportExcelClose()
            End With

            'Send the mail
            MailSend(Azienda, sMailSmtpUser, "", sMailTo, "", "", sMailObj, myReportGoMailReport.HtmlText, sReportFileName, "", 0)

            myReportGoMailReport = Nothing
            ' The attachment is removed once the send call returns; the value report below uses
            ' its own file name.
            File.Delete(sReportFileName)

            'Costruisce il report ANALISI FATTURATO IRENE a valore 
            '--------------------------------------------------------

            sReportName = "AnalisiFatturatoIreneValore"
            ' The value report repeats the quantity report step for step, using the Val columns
            ' instead of the Qt columns.
            myReportGoMailReport = New GoMailReport.GoMailReport
            nReportYear = myReportGoMailReport.GoDataToAnno(nReportDate)
            sMailObj = "Analisi Fatturato Irene a valore - Anno " & nReportYear.ToString & "/" & (nReportYear - 1).ToString & " - Data " & myReportGoMailReport.GoDataToText(nReportDate)
            sMailMsg = sMailObj
            sReportFileName = ""

            With myReportGoMailReport
                .ConnectionString = m_ConnectionString
                .DataBaseName = Azienda.NomeDb
                .Title = sMailObj
                .Message = sMailMsg
                .TableWidth = "1500px"
                .ReportTotalFirstRow = False

                'Intestazione delle colonne
                .TableColumnAdd(New GoMailReportColumn("JGruppo", "Gruppo", "10"))
                .TableColumnAdd(New GoMailReportColumn("DesGruppo", "Descrizione gruppo", "40"))
                .TableColumnHeaderAdd(New GoMailReportColumnHeader("GRUPPO MERCEOLOGICO", 2))

                'Colonne calcolate
                sReportQueryCol1 = "IFERROR((([ValAtt]/[ValPre])-1)*100,0)"
                sReportQueryCol2 = "[ValAtt]-[ValPre]"
                sReportQueryCol3 = "IFERROR(([ValAtt]/[TS.ValAtt])*100,0)"

                sReportQueryCol4 = "IFERROR((([ValAttPer]/[ValPrePer])-1)*100,0)"
                sReportQueryCol5 = "[ValAttPer]-[ValPrePer]"
                sReportQueryCol6 = "IFERROR(([ValAttPer]/[TS.ValAttPer])*100,0)"

                .TableColumnAdd(New GoMailReportColumn("ValAtt", "", "", GoMailReportColumn.eVarType.VarNumeric, 2, True, , , , , True))
                .TableColumnAdd(New GoMailReportColumn("ValPre", "", "", GoMailReportColumn.eVarType.VarNumeric, 2, True, , , , , True))
                .TableColumnAdd(New GoMailReportColumn("PerAttPre", "%", "10", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol1))
                .TableColumnAdd(New GoMailReportColumn("DeltaAttPre", "Delta", "", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol2))
                .TableColumnAdd(New GoMailReportColumn("IncRepPre", "% Incidenza", "10", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol3))

                .TableColumnHeaderAdd(New GoMailReportColumnHeader("FATTURATO MENSILE", 5))

                .TableColumnAdd(New GoMailReportColumn("ValAttPer", "", "", GoMailReportColumn.eVarType.VarNumeric, 2, True, , , , , True))
                .TableColumnAdd(New GoMailReportColumn("ValPrePer", "", "", GoMailReportColumn.eVarType.VarNumeric, 2, True, , , , , True))
                .TableColumnAdd(New GoMailReportColumn("PerAttPrePer", "%", "10", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol4))
                .TableColumnAdd(New GoMailReportColumn("DeltaAttPrePer", "Delta", "", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol5))
                .TableColumnAdd(New GoMailReportColumn("IncRepPrePer", "% Incidenza", "10", GoMailReportColumn.eVarType.VarNumeric, 2, , , , , sReportQueryCol6))

                .TableColumnHeaderAdd(New GoMailReportColumnHeader("FATTURATO PROGRESSIVO", 5))


                'Nome dell'allegato 
                sReportFileName = System.IO.Path.Combine(System.IO.Path.GetTempPath, sReportName & ".xlsx")

                .ReportExcelOpen(sReportFileName)
                Try
                ' The twelve monthly sheets are filled the same way as in the quantity report.
                For nMese As Int16 = 1 To 12
                    Dim sNomeMese As String = MonthName(nMese)

                    'Nome della colonna con calcoli
                    .TableColumnTitle("ValAtt") = sNomeMese & " " & nReportYear.ToString
                    .TableColumnTitle("ValPre") = sNomeMese & " " & (nReportYear - 1).ToString
                    .TableColumnTitle("ValAttPer") = "Progressivo " & sNomeMese & " " & nReportYear.ToString
                    .TableColumnTitle("ValPrePer") = "Progressivo " & sNomeMese & " " & (nReportYear - 1).ToString

                    .ReportExcelCreateSheet(nMese, sNomeMese)

                    Using myConnStat As SqlConnection = New SqlConnection(Azienda.ConnectionStringAzienda)
                        myConnStat.Open()
                        Using myCmdStat As SqlCommand = New SqlCommand("sp_StatGU003_Key", myConnStat)
                            myCmdStat.CommandType = CommandType.StoredProcedure
                            myCmdStat.CommandTimeout = Azienda.CommandTimeout
                            With myCmdStat.Parameters
                                .Add("HostId", SqlDbType.Char, 12)
                                .Item("HostId").Direction = ParameterDirection.Input
                                .Item("HostId").Value = HostId
                                .Add("JClasse", SqlDbType.VarChar, 4)
                                .Item("JClasse").Direction = ParameterDirection.Input
                                .Item("JClasse").Value = ""
                                .Add("Mese", SqlDbType.SmallInt)
                                .Item("Mese").Direction = ParameterDirection.Input
                                .Item("Mese").Value = nMese
                            End With
                            'Legge informazioni
                            Dim myReadStat As SqlDataReader = myCmdStat.ExecuteReader()
                            Dim nTotRec As Int16 = 0
                            While myReadStat.Read
                                nTotRec += 1
                                .TableColumnCellSumText("JGruppo") = "TOTALE " & myReadStat("JClasse") & " - " & myReadStat("DesClasse")
                                .TableColumnCellSumTextSpan("JGruppo") = 1
                                ' The query is built the same way as in the quantity report.
                                .Query = "sp_StatGU003_Key '" & Replace(HostId, "'", "''") & "', '" & Replace(myReadStat("JClasse").ToString, "'", "''") & "', " & nMese.ToString
                                .ReportExcelExecuteQuery()
                            End While
                            myReadStat.Close()

                            .TableColumnCellSumText("JGruppo") = "TOTALE"
                            .TableColumnCellSumTextSpan("JGruppo") = 1
                            .ReportExcelTotal(GoMailReport.GoMailReport.eExcelTotalStyle.TotalSheet)
                        End Using
                    End Using
                Next

                Catch
                    ' A failure here happens after the quantity mail has already been sent, so the
                    ' recipients get only the first report.
                    .ReportExcelClose()
                    File.Delete(sReportFileName)
                    Throw
                End Try
                .ReportExcelClose()
            End With

            'Send the mail
            MailSend(Azienda, sMailSmtpUser, "", sMailTo, "", "", sMailObj, myReportGoMailReport.HtmlText, sReportFileName, "", 0)

            myReportGoMailReport = Nothing
            File.Delete(sReportFileName)


            Finally
            'Remove temp table in SQL
            Using myConnStat As SqlConnection = New SqlConnection(Azienda.ConnectionStringAzienda)
                myConnStat.Open()
                Using myCmdStat As SqlCommand = New SqlCommand("sp_StatGU003_Del", myConnStat)
                    myCmdStat.CommandType = CommandType.StoredProcedure
                    myCmdStat.CommandTimeout = Azienda.CommandTimeout
                    With myCmdStat.Parameters
                        .Add("HostId", SqlDbType.Char, 12)
                        .Item("HostId").Direction = ParameterDirection.Input
                        .Item("HostId").Value = HostId
                    End With
                    myCmdStat.ExecuteNonQuery()
                End Using
            End Using


            End Try

            ' The success entry is written only in debug mode.
            If m_Debug = True Then EventLog.WriteEntry("MailPrisaViaReportAnalisiFatturatoIreneVolumeValore (" & Azienda.NomeDb & ") - OK")

        Catch ex As Exception
            ' The error is logged with the database name and not rethrown, so the caller carries
            ' on.
            EventLog.WriteEntry("MailPrisaViaReportAnalisiFatturatoIreneVolumeValore (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

#End Region

End Class
