' Scheduled per-company jobs of the GoPlusService Windows service: one builds a twelve-sheet Excel
' workbook of monthly customer turnover and mails it, and four others read timing parameters from
' the company database and hand work to GoPlusServiceDogane, EvneNix.EvneNixScrigno, or a loop
' that registers plant document files. Every job reads its settings through a stored procedure on
' Azienda.ConnectionStringAzienda and exits quietly when a required setting is empty. Each of the
' four timed jobs runs only inside a daily HHMMSS window and after a minimum interval, stamping a
' per-job time on Azienda before the work starts. Errors are caught per job and written to the
' service EventLog with the company database name.
Imports System
Imports System.Security
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web

Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Directory value handed to the EvneNix.EvneNixScrigno constructor when the import job runs.
    ''' </summary>
    Private m_DirProgrammi As String

#Region "Mail"

    ''' <summary>
    ''' Builds the monthly turnover workbook and mails it. The stats rows are created under HostId,
    ''' read month by month into the workbook, then deleted in the Finally block whether or not the
    ''' mail was sent; any exception ends up in the outer Catch and is logged.
    ''' </summary>
    Private Sub MailPrisaViaReportFatturatoMensileClienti(ByRef Azienda As GoAzienda)
        Try
            Dim ServiceId As Short = GoServiceId.PrisaViaReportFatturatoMensileClienti

            Dim MailSmtpUser As String = ""
            Dim MailTo As String = ""
            Dim MailObj As String = ""
            Dim MailMsg As String = ""
            Dim FileName As String = ""
            Dim MailAttach As String = ""

            Dim ReportFM As Boolean = False

            Dim FmtPerAttPre As String = ""
            Dim FmtDeltaAttPre As String = ""
            Dim FmtPerAttPrePer As String = ""
            Dim FmtDeltaAttPrePer As String = ""

            ' The same HostId is passed to sp_StatGU004_Crea, sp_StatGU004_Key and
            ' sp_StatGU004_Del, so the rows created, read and deleted all share this value.
            Dim HostId As String = GetHostId(Azienda)

            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()

                Using cm As New SqlCommand("sp_MailService_Key", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandTimeout = Azienda.CommandTimeout

                    With cm
                        With .Parameters
                            .Add("ServiceId", SqlDbType.SmallInt)
                            .Item("ServiceId").Direction = ParameterDirection.Input
                            .Item("ServiceId").Value = ServiceId
                        End With
                    End With

                    Dim dr As SqlDataReader = cm.ExecuteReader()

                    ' With no row the defaults stay, MailTo remains empty and the job exits below.
                    If dr.Read Then
                        MailSmtpUser = dr("MailSmtpUser").ToString.Trim()
                        MailTo = dr("MailTo").ToString.Trim()
                        MailObj = dr("MailObj").ToString.Trim()
                        MailMsg = dr("MailMsg").ToString.Trim()
                        ' Implicit conversion to Boolean; a DBNull in ReportFM raises a cast error
                        ' that the outer Catch logs.
                        ReportFM = dr("ReportFM")
                    End If

                    dr.Close()

                End Using
            End Using

            ' Leaving here happens before sp_StatGU004_Crea runs, so there are no stats rows for
            ' the Finally block to remove.
            If MailTo = "" Then Exit Sub

            Dim qDate As Integer = 0
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()

                Using cm As New SqlCommand("sp_StatGU004_Crea", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandTimeout = Azienda.CommandTimeout

                    With cm
                        With .Parameters
                            .Add("HostId", SqlDbType.Char, 12)
                            .Item("HostId").Direction = ParameterDirection.Input
                            .Item("HostId").Value = HostId

                            .Add("ReportFM", SqlDbType.Bit)
                            .Item("ReportFM").Direction = ParameterDirection.Input
                            .Item("ReportFM").Value = ReportFM

                            ' Three output parameters are filled by the procedure; only DDocAttFin
                            ' drives the report year and title.
                            .Add("DDocAttFin", SqlDbType.Int)
                            .Item("DDocAttFin").Direction = ParameterDirection.Output

                            .Add("DDocPerFin", SqlDbType.Int)
                            .Item("DDocPerFin").Direction = ParameterDirection.Output

                            .Add("DDocPreFin", SqlDbType.Int)
                            .Item("DDocPreFin").Direction = ParameterDirection.Output
                        End With
                        .ExecuteNonQuery()

                        ' Integer date value returned by the procedure, turned into a year and a
                        ' display text by GoMailReport.
                        qDate = .Parameters("DDocAttFin").Value

                        Dim qDate2 As Integer = .Parameters("DDocPerFin").Value
                        Dim qDate3 As Integer = .Parameters("DDocPreFin").Value

                    End With

                End Using
            End Using

            Dim Anno As Short = 0
            MailAttach = "FatturatoMensileClienti"
            Dim MailReport As New GoMailReport.GoMailReport

            Anno = MailReport.GoDataToAnno(qDate)

            ' The subject names the current year Anno and the previous one Anno - 1, matching the
            ' two value columns per month; the same text is reused as the report title and
            ' message.
            MailObj = "Fatturato mensile per cliente - " & "Anno " & Anno.ToString & "/" & (Anno - 1).ToString & " - Data " & MailReport.GoDataToText(qDate)
            MailMsg = MailObj
            FileName = ""

            ' Tracks whether the workbook is open so the Finally block closes it only if the loop
            ' failed midway; it is reset right after ReportExcelClose so it is never closed twice.
            Dim ExcelAperto As Boolean = False
            Try
            With MailReport

                ' The report reaches the data through m_ConnectionString with DataBaseName set,
                ' not through the company connection string used by the stored procedures.
                .ConnectionString = m_ConnectionString
                .DataBaseName = Azienda.NomeDb
                .Title = MailObj
                .Message = MailMsg

                .TableWidth = "1500px"

                .ReportTotalFirstRow = True

                .TableColumnAdd(New GoMailReport.GoMailReportColumn("JConto", "Codice", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", True, "", False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Ragione sociale", "40", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "TOTALE", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("Citta", "Città", "30", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("Provincia", "Provincia", "10", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))

                ' The span of 4 matches the four customer columns just added.
                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader("CLIENTE", 4))

                ' Computed columns: the bracketed tokens match column keys added below. With
                ' ValAtt 1200 and ValPre 1000, PerAttPre gives ((1200/1000)-1)*100 = 20 and
                ' DeltaAttPre gives 200; when ValPre is 0 the division errors and IFERROR yields
                ' 0.
                FmtPerAttPre = "IFERROR((([ValAtt]/[ValPre])-1)*100,0)"
                FmtDeltaAttPre = "[ValAtt]-[ValPre]"
                FmtPerAttPrePer = "IFERROR((([ValAttPer]/[ValPrePer])-1)*100,0)"
                FmtDeltaAttPrePer = "[ValAttPer]-[ValPrePer]"

                .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValAtt", "", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, "", True, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValPre", "", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, "", True, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerAttPre", "%", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, False, "", "", False, FmtPerAttPre, False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("DeltaAttPre", "Delta", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, False, "", "", False, FmtDeltaAttPre, False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValAttPer", "", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, "", True, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("ValPrePer", "", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, True, "", "", False, "", True, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("PerAttPrePer", "%", "10", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, False, "", "", False, FmtPerAttPrePer, False, "", 0))
                .TableColumnAdd(New GoMailReport.GoMailReportColumn("DeltaAttPrePer", "Delta", "", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, 2, False, "", "", False, FmtDeltaAttPrePer, False, "", 0))

                ' The span of 8 matches the eight turnover columns: month and progressive values
                ' for both years, each with percentage and delta.
                .TableColumnHeaderAdd(New GoMailReport.GoMailReportColumnHeader("FATTURATO MENSILE", 8))

                ' Fixed file name in the temp folder; the Finally block deletes it once FileName
                ' is set.
                FileName = Path.Combine(Path.GetTempPath(), MailAttach & ".xlsx")

                .ReportExcelOpen(FileName)
                ExcelAperto = True

                ' One sheet per month, MeseId 1 to 12; MonthName(MeseId, False) gives the full
                ' month name used for the sheet and titles.
                For MeseId As Short = 1 To 12
                    Dim Mese As String = MonthName(MeseId, False)

                    ' Column titles are rewritten before each sheet is created, so each sheet
                    ' carries its own month in the headers.
                    .TableColumnTitle("ValAtt") = Mese & " " & Anno.ToString
                    .TableColumnTitle("ValPre") = Mese & " " & (Anno - 1).ToString
                    .TableColumnTitle("ValAttPer") = "Progressivo " & Mese & " " & Anno.ToString
                    .TableColumnTitle("ValPrePer") = "Progressivo " & Mese & " " & (Anno - 1).ToString

                    .ReportExcelCreateSheet(MeseId, Mese)

                    ' The query is built as text, with single quotes in HostId doubled so the
                    ' value stays one SQL string literal; MeseId selects the month's rows.
                    .Query = "sp_StatGU004_Key " & "'" & HostId.Replace("'", "''") & "', " & MeseId.ToString

                    .ReportExcelExecuteQuery()
                Next

                .ReportExcelClose()
                ExcelAperto = False

            End With

            ' The HTML built by the report is sent as the body and the workbook as the attachment.
            MailSend(Azienda,
                        MailSmtpUser,
                        "",
                        MailTo,
                        "",
                        "",
                        MailObj,
                        MailReport.HtmlText,
                        FileName,
                        "",
                        0
                        )

            MailReport = Nothing

            Finally
            ' Cleanup runs on success and on failure: close a still-open workbook, delete the temp
            ' file, then remove this HostId's stats rows.
            If ExcelAperto Then MailReport.ReportExcelClose()
            If FileName <> "" Then File.Delete(FileName)

            ' Removes this host's statistics rows after the mail is sent or the report fails.
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()

                Using cm As New SqlCommand("sp_StatGU004_Del", cn)
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandTimeout = Azienda.CommandTimeout

                    With cm
                        With .Parameters
                            .Add("HostId", SqlDbType.Char, 12)
                            .Item("HostId").Direction = ParameterDirection.Input
                            .Item("HostId").Value = HostId
                        End With
                        .ExecuteNonQuery()
                    End With

                End Using
            End Using
            End Try

            ' Success is logged only in debug mode; failures are always logged.
            If m_Debug = True Then
                EventLog.WriteEntry("MailPrisaViaReportFatturatoMensileClienti (" & Azienda.NomeDb & ") - OK")
            End If

        Catch ex As Exception
            EventLog.WriteEntry("MailPrisaViaReportFatturatoMensileClienti (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

#End Region

#Region "WebServiceDogane"

    ''' <summary>
    ''' Runs GoPlusServiceDogane.DoganeSync for a company when the settings from sp_ParamAcc_Key
    ''' enable it, the current time is in the configured window and the configured interval has
    ''' passed since the last run.
    ''' </summary>
    Private Sub WebServiceDoganeSync(ByRef Azienda As GoAzienda)

        If m_Debug = True Then
            EventLog.WriteEntry("WebServiceDoganeSync (" & Azienda.NomeDb & ") - Start")
        End If

        Try
            ' Defaults to "N" so a missing settings row disables the job at the first check below.
            Dim TpAmbienteWs As String = "N"

            Dim PathWs As String = ""

            Dim UserNameWs As String = ""
            Dim PasswordWs As String = ""

            Dim MailSmtpUserWs As String = ""
            Dim MailToWs As String = ""

            Dim LockedWs As Boolean = False

            Dim TSyncIni As Integer = 0
            Dim TsyncFin As Integer = 0
            Dim TSyncInt As Integer = 0

            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()

                Using cm As New SqlCommand("sp_ParamAcc_Key", cn)
                    cm.CommandType = CommandType.StoredProcedure

                    Dim dr As SqlDataReader = cm.ExecuteReader()

                    If dr.Read Then

                        TpAmbienteWs = dr("TpAmbienteWs").ToString.Trim()

                        PathWs = dr("PathWs").ToString.Trim()

                        UserNameWs = dr("UserNameWs").ToString.Trim()
                        PasswordWs = dr("PasswordWs").ToString.Trim()

                        MailSmtpUserWs = dr("MailSmtpUserWs").ToString.Trim()
                        MailToWs = dr("MailToWs").ToString.Trim()

                        LockedWs = dr("LockedWs")

                        TSyncIni = dr("TSyncIniWs")
                        TsyncFin = dr("TSyncFinWs")
                        TSyncInt = dr("TSyncIntWs")

                    End If

                    dr.Close()

                End Using
            End Using

            ' Each required setting must be present; any empty one stops the job without logging.
            If TpAmbienteWs = "N" Then Exit Sub

            If String.IsNullOrEmpty(PathWs) Then Exit Sub

            If String.IsNullOrEmpty(UserNameWs) Then Exit Sub
            If String.IsNullOrEmpty(PasswordWs) Then Exit Sub

            If String.IsNullOrEmpty(MailSmtpUserWs) Then Exit Sub
            If String.IsNullOrEmpty(MailToWs) Then Exit Sub

            ' A locked configuration also stops the job silently.
            If LockedWs Then Exit Sub

            Dim dt As Date = Date.Now
            ' Current time packed as HHMMSS in one integer, e.g. 14:05:30 gives 140530, so it
            ' compares directly with the stored window bounds.
            Dim dHms As Integer = (dt.Hour * 10000) +
                               (dt.Minute * 100) +
                               dt.Second

            ' A zero bound disables the job; the window is inclusive and does not wrap midnight,
            ' so if TSyncIni is greater than TsyncFin no time qualifies. With 80000 to 180000,
            ' 07:59:59 is skipped and 18:00:00 still runs.
            If TSyncIni = 0 Or TsyncFin = 0 Or dHms < TSyncIni Or dHms > TsyncFin Then Exit Sub

            ' Next allowed run is the last stamp plus TSyncInt seconds; e.g. a stamp at 10:00:00
            ' with 300 allows a run only after 10:05:00, since equality still exits.
            Dim dTim As Date = Azienda.DoganeTime.Add(New TimeSpan(0, 0, TSyncInt))

            If dt <= dTim Then Exit Sub

            ' The stamp is set before the sync, so a sync that throws is not retried until the
            ' interval passes again; Azienda is ByRef so the caller sees the new value on later
            ' ticks.
            Azienda.DoganeTime = dt

            Dim GoService As New GoPlusServiceDogane(Azienda, m_Debug, EventLog)
            GoService.DoganeSync()

            If m_Debug = True Then
                EventLog.WriteEntry("WebServiceDoganeSync (" & Azienda.NomeDb & ") - OK")
            End If

        Catch ex As Exception
            EventLog.WriteEntry("WebServiceDoganeSync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try

    End Sub

#End Region

#Region "ImportDaa"
    ''' <summary>
    ''' Same scheduling as WebServiceDoganeSync, using the ImpDaa settings from sp_ParamAcc_Key and
    ''' ImpDaaTime, then runs GoPlusServiceDogane.ImportDaaSync; there is no environment or lock
    ''' check here.
    ''' </summary>
    Private Sub ImportDaaSync(ByRef Azienda As GoAzienda)

        If m_Debug = True Then
            EventLog.WriteEntry("ImportDaaSync (" & Azienda.NomeDb & ") - Start")
        End If

        Dim PathImpDaa As String = ""

        Dim MailSmtpImpDaa As String = ""
        Dim MailToImpDaa As String = ""

        Dim TSyncIni As Integer = 0
        Dim TsyncFin As Integer = 0
        Dim TSyncInt As Integer = 0

        Try

            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()

                Using cm As New SqlCommand("sp_ParamAcc_Key", cn)
                    cm.CommandType = CommandType.StoredProcedure

                    Dim dr As SqlDataReader = cm.ExecuteReader()

                    If dr.Read Then

                        PathImpDaa = dr("PathImpDaa").ToString.Trim()

                        MailSmtpImpDaa = dr("MailSmtpImpDaa").ToString.Trim()
                        MailToImpDaa = dr("MailToImpDaa").ToString.Trim()

                        TSyncIni = dr("TSyncIniImpDaa")
                        TsyncFin = dr("TSyncFinImpDaa")
                        TSyncInt = dr("TSyncIntImpDaa")

                    End If

                    dr.Close()

                End Using
            End Using

            ' Any empty path or mail setting, including a missing settings row, ends the job
            ' silently.
            If String.IsNullOrEmpty(PathImpDaa) Then Exit Sub

            If String.IsNullOrEmpty(MailSmtpImpDaa) Then Exit Sub
            If String.IsNullOrEmpty(MailToImpDaa) Then Exit Sub

            Dim dt As Date = Date.Now
            Dim dHms As Integer = (dt.Hour * 10000) +
                               (dt.Minute * 100) +
                               dt.Second

            If TSyncIni = 0 Or TsyncFin = 0 Or dHms < TSyncIni Or dHms > TsyncFin Then Exit Sub

            Dim dTim As Date = Azienda.ImpDaaTime.Add(New TimeSpan(0, 0, TSyncInt))

            If dt <= dTim Then Exit Sub

            ' Stamped before the import, so a failure waits a full interval before the next
            ' attempt.
            Azienda.ImpDaaTime = dt

            Dim GoService As New GoPlusServiceDogane(Azienda, m_Debug, EventLog)
            GoService.ImportDaaSync()

            If m_Debug = True Then
                EventLog.WriteEntry("ImportDaaSync (" & Azienda.NomeDb & ") - OK")
            End If

        Catch ex As Exception
            EventLog.WriteEntry("ImportDaaSync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try

    End Sub
#End Region

#Region "ImportScrigno"
    ''' <summary>
    ''' Same scheduling pattern with settings from sp_ParamScr_Key and ImpScrignoTime, then runs
    ''' EvneNix.EvneNixScrigno.ImportFilesContabili.
    ''' </summary>
    Private Sub ImportScrignoSync(ByRef Azienda As GoAzienda)

        If m_Debug = True Then
            EventLog.WriteEntry("ImportScrignoSync (" & Azienda.NomeDb & ") - Start")
        End If

        Dim PathImport As String = ""

        Dim SmtpUser As String = ""
        Dim MailTo As String = ""

        Dim TSyncIni As Integer = 0
        Dim TsyncFin As Integer = 0
        Dim TSyncInt As Integer = 0

        Try

            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()

                Using cm As New SqlCommand("sp_ParamScr_Key", cn)
                    cm.CommandType = CommandType.StoredProcedure

                    Dim dr As SqlDataReader = cm.ExecuteReader()

                    If dr.Read Then

                        PathImport = dr("PathImport").ToString.Trim()

                        SmtpUser = dr("SmtpUser").ToString.Trim()
                        MailTo = dr("MailTo").ToString.Trim()

                        TSyncIni = dr("TImportIni")
                        TsyncFin = dr("TImportFin")
                        TSyncInt = dr("TImportInt")

                    End If

                    dr.Close()

                End Using
            End Using

            If String.IsNullOrEmpty(PathImport) Then Exit Sub

            If String.IsNullOrEmpty(SmtpUser) Then Exit Sub
            If String.IsNullOrEmpty(MailTo) Then Exit Sub

            ' Unlike the other jobs, the import folder must also exist on disk before the window
            ' and interval are checked.
            If Not Directory.Exists(PathImport) Then Exit Sub

            Dim dt As Date = Date.Now
            Dim dHms As Integer = (dt.Hour * 10000) +
                               (dt.Minute * 100) +
                               dt.Second

            If TSyncIni = 0 Or TsyncFin = 0 Or dHms < TSyncIni Or dHms > TsyncFin Then Exit Sub

            Dim dTim As Date = Azienda.ImpScrignoTime.Add(New TimeSpan(0, 0, TSyncInt))

            If dt <= dTim Then Exit Sub

            Azienda.ImpScrignoTime = dt

            ' m_DirProgrammi is passed along with the company, debug flag and EventLog.
            Dim GoService As New EvneNix.EvneNixScrigno(Azienda, m_DirProgrammi, m_Debug, EventLog)
            GoService.ImportFilesContabili()

            ' This success entry is written on every run, not only in debug mode.
            EventLog.WriteEntry("ImportScrignoSync (" & Azienda.NomeDb & ") - OK")

        Catch ex As Exception
            EventLog.WriteEntry("ImportScrignoSync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try

    End Sub
#End Region

#Region "Documenti Impianto"
    ''' <summary>
    ''' Scans plant document folders on disk and registers each top-level file through
    ''' sp_DocAll_Ins; it is enabled by the DocImpianti flag from sp_ParamCom_Key and follows the
    ''' same window and interval rules, using DocImpiantiTime.
    ''' </summary>
    Private Sub DocumentiImpiantiSync(ByRef Azienda As GoAzienda)

        If m_Debug = True Then
            EventLog.WriteEntry("DocumentiImpiantiSync (" & Azienda.NomeDb & ") - Start")
        End If

        Try
            Dim TpAcc As Boolean = False

            Dim PathDocImpianti As String = ""
            Dim TpPathDocImpianti As String = ""

            Dim TDocImpiantiIni As Integer = 0
            Dim TDocImpiantiFin As Integer = 0
            Dim TDocImpiantiInt As Integer = 0

            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()

                Using cm As New SqlCommand("sp_ParamCom_Key", cn)
                    cm.CommandType = CommandType.StoredProcedure

                    Dim dr As SqlDataReader = cm.ExecuteReader()

                    If dr.Read Then

                        TpAcc = dr("DocImpianti")
                        PathDocImpianti = dr("PathDocImpianti").ToString.Trim()
                        TpPathDocImpianti = dr("TpPathDocImpianti").ToString.Trim()

                        TDocImpiantiIni = dr("TDocImpiantiIni")
                        TDocImpiantiFin = dr("TDocImpiantiFin")
                        TDocImpiantiInt = dr("TDocImpiantiInt")

                    End If

                    dr.Close()

                End Using
            End Using

            ' Needs the DocImpianti flag set and a root folder; TpPathDocImpianti only picks how
            ' folder names are built.
            If Not TpAcc Or String.IsNullOrEmpty(PathDocImpianti) Then Exit Sub

            Dim dt As DateTime = DateTime.Now
            Dim dHms As Integer = (dt.Hour * 10000) +
                               (dt.Minute * 100) +
                               dt.Second

            ' Same inclusive HHMMSS window as the other jobs; a zero bound disables it.
            If TDocImpiantiIni = 0 Or TDocImpiantiFin = 0 Or dHms < TDocImpiantiIni Or dHms > TDocImpiantiFin Then Exit Sub

            Dim dTim As Date = Azienda.DocImpiantiTime.Add(New TimeSpan(0, 0, TDocImpiantiInt))

            If dt <= dTim Then Exit Sub

            ' Stamped before scanning, so a failed scan waits a full interval.
            Azienda.DocImpiantiTime = dt

            Dim Stringa As String = ""

            Stringa &= "SELECT    GmaImpianti.ImpiantoId," & vbCrLf
            Stringa &= "          GmaImpianti.YImpianto," & vbCrLf
            Stringa &= "          GmaImpianti.DesImpianto," & vbCrLf
            Stringa &= "          CliFor.Ragsoc," & vbCrLf
            Stringa &= "          GmaPathDocImpianti.PathDoc," & vbCrLf
            Stringa &= "          GmaPathDocImpianti.TpAll" & vbCrLf
            Stringa &= "FROM      GmaImpianti" & vbCrLf
            Stringa &= "INNER     JOIN CliFor" & vbCrLf
            Stringa &= "ON        CliFor.TpConto = 'C'" & vbCrLf
            Stringa &= "AND       CliFor.JConto  = GmaImpianti.JCliente" & vbCrLf
            ' This join has no condition on GmaImpianti, so each plant is paired with every path
            ' row that has PathDoc and TpAll set and SyncAll = 1.
            Stringa &= "INNER     JOIN GmaPathDocImpianti" & vbCrLf
            Stringa &= "ON        GmaPathDocImpianti.PathDoc <> ''" & vbCrLf
            Stringa &= "AND       GmaPathDocImpianti.TpAll   <> ''" & vbCrLf
            Stringa &= "AND       GmaPathDocImpianti.SyncAll =  1" & vbCrLf
            Stringa &= "ORDER BY GmaImpianti.YImpianto, GmaPathDocImpianti.PathDoc"

            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()

                Using cm As New SqlCommand(Stringa, cn)
                    cm.CommandType = CommandType.Text

                    ' The reader keeps this connection busy for the whole loop, which is why each
                    ' insert below opens its own connection.
                    Dim dr As SqlDataReader = cm.ExecuteReader()

                    While dr.Read

                        Dim FoldName As String = ""
                        ' DirectCast needs the column to come back as Integer; any other type
                        ' throws and is logged by the outer Catch. Value 42 becomes "000042".
                        Dim YImpianto As String = DirectCast(dr("YImpianto"), Integer).ToString("000000")

                        ' Picks the folder name layout: "0" is the code alone, "1" code - RagSoc,
                        ' "2" code - RagSoc - DesImpianto, "3" code - DesImpianto, "4" RagSoc -
                        ' code, "5" RagSoc - code - DesImpianto. Any other value leaves FoldName
                        ' empty, so PathDoc is looked up directly under the root.
                        Select Case TpPathDocImpianti
                            Case "0"
                                FoldName = YImpianto
                            Case "1"
                                FoldName = YImpianto & " - " & dr("RagSoc").ToString.Trim()
                            Case "2"
                                FoldName = YImpianto & " - " & dr("RagSoc").ToString.Trim() & " - " & dr("DesImpianto").ToString.Trim()
                            Case "3"
                                FoldName = YImpianto & " - " & dr("DesImpianto").ToString.Trim()
                            Case "4"
                                FoldName = dr("RagSoc").ToString.Trim() & " - " & YImpianto
                            Case "5"
                                FoldName = dr("RagSoc").ToString.Trim() & " - " & YImpianto & " - " & dr("DesImpianto").ToString.Trim()
                        End Select

                        FoldName = PathReplace(FoldName)
                        ' The path is root, then the plant folder, then the PathDoc subfolder of
                        ' the current row.
                        Dim FileName As String = System.IO.Path.Combine(PathDocImpianti, FoldName)

                        FileName = System.IO.Path.Combine(FileName, dr("PathDoc").ToString)

                        ' Plants without a folder on disk are skipped without logging.
                        If Not Directory.Exists(FileName) Then Continue While

                        ' Only files directly in the folder are registered; subfolders are not
                        ' searched.
                        For Each svFileName As String In My.Computer.FileSystem.GetFiles(FileName, FileIO.SearchOption.SearchTopLevelOnly)

                            ' A new connection per file, opened and disposed around a single
                            ' insert.
                            Using cn2 As New SqlConnection(Azienda.ConnectionStringAzienda)
                                cn2.Open()

                                Using cm2 As New SqlCommand("sp_DocAll_Ins", cn2)
                                    cm2.CommandType = CommandType.StoredProcedure

                                    cm2.CommandTimeout = Azienda.CommandTimeout

                                    With cm2
                                        With .Parameters
                                            ' The document is registered as type "IMP" against the
                                            ' plant's ImpiantoId, with the path row's TpAll.
                                            .Add("DocTp", SqlDbType.VarChar, 3)
                                            .Item("DocTp").Direction = ParameterDirection.Input
                                            .Item("DocTp").Value = "IMP"

                                            .Add("DocId", SqlDbType.Int)
                                            .Item("DocId").Direction = ParameterDirection.Input
                                            .Item("DocId").Value = dr("ImpiantoId")

                                            .Add("TpAll", SqlDbType.VarChar, 6)
                                            .Item("TpAll").Direction = ParameterDirection.Input
                                            .Item("TpAll").Value = dr("TpAll")

                                            ' SqlClient cuts input strings longer than the
                                            ' declared size, so the name is kept to 50 characters
                                            ' and the full path to 300.
                                            .Add("Note", SqlDbType.VarChar, 50)
                                            .Item("Note").Direction = ParameterDirection.Input
                                            .Item("Note").Value = Path.GetFileName(svFileName)

                                            .Add("Url", SqlDbType.VarChar, 300)
                                            .Item("Url").Direction = ParameterDirection.Input
                                            .Item("Url").Value = svFileName

                                        End With
                                        .ExecuteNonQuery()
                                    End With
                                End Using
                            End Using

                        Next

                    End While

                    dr.Close()

                End Using
            End Using


            If m_Debug = True Then
                EventLog.WriteEntry("DocumentiImpiantiSync (" & Azienda.NomeDb & ") - OK")
            End If

        Catch ex As Exception
            ' Any failure, including one partway through the scan, stops this run and is logged;
            ' files already inserted stay registered.
            EventLog.WriteEntry("DocumentiImpiantiSync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try

    End Sub
#End Region

End Class
