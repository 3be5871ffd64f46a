' Per-company periodic jobs of a Windows service. Each method reads its settings through stored
' procedures on the company or the central Plus database. It then gates the work on a daily HHMMSS
' window, on per-company intervals, or on CheckExecService, and hands the actual work to helper
' classes or to a child process. Last-run timestamps kept on the GoAzienda object are the shared
' state that throttles repeated calls. Every failure is caught and written to EventLog, and
' m_Debug adds Start/OK trace entries.
Imports System.Data.SqlClient

Imports GoPlusDogane
Imports GoMailReport

Partial Public Class GoPlusService
	Inherits System.ServiceProcess.ServiceBase

	''' <summary>
	''' Runs up to three independent electronic-invoice jobs (transmit, receive, daily Db/debug) for
	''' one company, sharing a single GoPlusServiceFatSdi instance among whichever jobs are due.
	''' </summary>
	Private Sub FatSdiSync(ByRef Azienda As GoAzienda)
		If m_Debug Then EventLog.WriteEntry("FatSdiSync (" & Azienda.NomeDb & ") - Start")
		' m_ConnectionString must already end with a separator, because "Database=" is appended
		' directly.
		Dim DbConnectionString As String = m_ConnectionString & "Database=" & Azienda.NomeDb & ";"

		Try

			Dim Url As String = ""
			Dim TSyncIni As Integer = 0
			Dim TSyncFin As Integer = 0
			Dim TSyncTxInt As Integer = 0
			Dim TSyncRxInt As Integer = 0
			' Fixed at 86400 seconds, so the Db job runs at most once a day; unlike the other two
			' intervals it is not read from configuration.
			Dim TSyncDbInt As Integer = 86400

			Dim TbCfg As Data.SqlClient.SqlDataReader
			Using SqlConn As New SqlConnection(DbConnectionString)
				SqlConn.Open()

				Using SqlComm As New SqlClient.SqlCommand("sp_ParamFat_Key", SqlConn)
					SqlComm.CommandType = CommandType.StoredProcedure
					TbCfg = SqlComm.ExecuteReader
					' With no configuration row, Url stays empty and the method exits at the next
					' check.
					If TbCfg.Read Then
						Url = TbCfg("UrlSync").ToString.Trim
						' Implicit conversion to Integer: a NULL column throws here, and the Catch
						' below logs it.
						TSyncIni = TbCfg("TSyncIni")
						TSyncFin = TbCfg("TSyncFin")
						TSyncTxInt = TbCfg("TSyncTxInt")
						TSyncRxInt = TbCfg("TSyncRxInt")
					End If
					TbCfg.Close()
				End Using
			End Using

			If String.IsNullOrEmpty(Url) Then Exit Sub

			Dim DatePresent As DateTime = DateTime.Now
			' Packs the clock into HHMMSS, e.g. 14:05:30 gives 140530, so it can be compared with
			' TSyncIni/TSyncFin stored in the same form.
			Dim TimePresent As Integer = DatePresent.Hour * 10000 +
				DatePresent.Minute * 100 +
				DatePresent.Second
			' A zero bound disables syncing, and the window is inclusive. It cannot span midnight:
			' Ini 220000 with Fin 020000 never passes, since no time is both ≥220000 and ≤20000.
			If TSyncIni = 0 Or TSyncFin = 0 Or TimePresent < TSyncIni Or TimePresent > TSyncFin Then Exit Sub

			' Each job is due once "now" is later than its last run plus its interval in seconds;
			' a zero interval makes it due on every call after the last run.
			Dim DateTxTime As DateTime = Azienda.FatSdiTxTime.Add(New TimeSpan(0, 0, TSyncTxInt))
			Dim DateRxTime As DateTime = Azienda.FatSdiRxTime.Add(New TimeSpan(0, 0, TSyncRxInt))
			Dim DateDbTime As DateTime = Azienda.FatSdiDbTime.Add(New TimeSpan(0, 0, TSyncDbInt))
			If DateTime.Compare(DatePresent, DateTxTime) > 0 Or
					DateTime.Compare(DatePresent, DateRxTime) > 0 Or
					DateTime.Compare(DatePresent, DateDbTime) > 0 Then
				' The helper is built only when at least one job is due.
				Dim PlusServiceFatSdi As New GoPlusServiceFatSdi(Azienda, m_DirProgrammi, m_Debug, EventLog)
				If DateTime.Compare(DatePresent, DateTxTime) > 0 Then
					' The timestamp is updated before the call, so a job that throws is not
					' retried until its interval elapses again.
					Azienda.FatSdiTxTime = DatePresent
					If m_Debug Then EventLog.WriteEntry("FatSdiTxSync (" & Azienda.NomeDb & ") - Crea PlusServiceFatSdi")
					PlusServiceFatSdi.FatSdiTxSync()
				End If
				If DateTime.Compare(DatePresent, DateRxTime) > 0 Then
					Azienda.FatSdiRxTime = DatePresent
					If m_Debug Then EventLog.WriteEntry("FatSdiRxSync (" & Azienda.NomeDb & ") - Crea PlusServiceFatSdi")
					PlusServiceFatSdi.FatSdiRxSync()
				End If
				If DateTime.Compare(DatePresent, DateDbTime) > 0 Then
					Azienda.FatSdiDbTime = DatePresent
					If m_Debug Then EventLog.WriteEntry("FatSdiDbSync (" & Azienda.NomeDb & ") - Crea PlusServiceFatSdi")
					' The daily Db branch runs FatSdiDebug.
					PlusServiceFatSdi.FatSdiDebug()
				End If
			End If

			If m_Debug Then EventLog.WriteEntry("FatSdiSync (" & Azienda.NomeDb & ") - OK")
		Catch ex As Exception
			' Errors here always reach the event log, as in the other services in this class.
			EventLog.WriteEntry("FatSdiSync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Syncs one company with ReWiDe, but only if two flags allow it: the company's row in the
	''' central Plus database and the company's general parameters. Then it needs complete
	''' credentials, the time window and an elapsed interval.
	''' </summary>
	Private Sub ReWiDeSync(ByRef Azienda As GoAzienda)

		If m_Debug Then EventLog.WriteEntry("ReWiDeSync (" & Azienda.NomeDb & ") - Start")

		Try

			Dim SyncAbilitato As Boolean = False
			Using SqlConn As New SqlConnection(Azienda.ConnectionString & "Database= Plus;")
				SqlConn.Open()
				Using SqlComm As New SqlClient.SqlCommand("sp_Aziende_Key", SqlConn)
					SqlComm.CommandType = CommandType.StoredProcedure
					With SqlComm
						' The company code is passed as VarChar(3).
						.Parameters.Add("Azienda", SqlDbType.VarChar, 3)
						.Parameters("Azienda").Direction = ParameterDirection.Input
						.Parameters("Azienda").Value = Azienda.Azienda

						Dim GoDataReader As SqlClient.SqlDataReader = SqlComm.ExecuteReader
						If GoDataReader.Read Then
							SyncAbilitato = GoDataReader("ReWiDeSync")
						End If
						GoDataReader.Close()
					End With
				End Using
			End Using
			If Not SyncAbilitato Then Exit Sub

			Using SqlConn As New SqlConnection(Azienda.ConnectionStringAzienda)
				SqlConn.Open()
				Using SqlComm As New SqlClient.SqlCommand("sp_ParamGen_Key", SqlConn)
					SqlComm.CommandType = CommandType.StoredProcedure
					Dim GoDataReader As SqlClient.SqlDataReader = SqlComm.ExecuteReader
					If GoDataReader.Read Then
						' SyncAbilitato is True at this point, so if sp_ParamGen_Key returns no
						' row the earlier True from the Plus database stands.
						SyncAbilitato = GoDataReader("ReWiDeSync")
					End If
					GoDataReader.Close()
				End Using
			End Using
			If Not SyncAbilitato Then Exit Sub

			Dim UrlSync As String = ""
			Dim CodUtente As String = ""
			Dim PswUtente As String = ""
			Dim CodDominio As String = ""
			Dim CodAzienda As String = ""
			Dim TSyncIni As Integer = 0
			Dim TSyncFin As Integer = 0
			Dim TSyncInt As Integer = 0
			Using SqlConn As New SqlConnection(Azienda.ConnectionStringAzienda)
				SqlConn.Open()
				Using SqlComm As New SqlClient.SqlCommand("sp_ParamRwd_Key", SqlConn)
					SqlComm.CommandType = CommandType.StoredProcedure
					Dim GoDataReader As SqlClient.SqlDataReader = SqlComm.ExecuteReader
					If GoDataReader.Read Then
						UrlSync = GoDataReader("Url").ToString.Trim
						CodUtente = GoDataReader("CodUtente").ToString.Trim
						PswUtente = GoDataReader("PswUtente").ToString.Trim
						CodDominio = GoDataReader("CodDominio").ToString.Trim
						CodAzienda = GoDataReader("CodAzienda").ToString.Trim
						TSyncIni = GoDataReader("TSyncIni")
						TSyncFin = GoDataReader("TSyncFin")
						TSyncInt = GoDataReader("TSyncInt")
					End If
					GoDataReader.Close()
				End Using
			End Using
			' All five values are required; any one blank or missing silently skips the sync.
			If String.IsNullOrEmpty(UrlSync) Then Exit Sub
			If String.IsNullOrEmpty(CodUtente) Then Exit Sub
			If String.IsNullOrEmpty(PswUtente) Then Exit Sub
			If String.IsNullOrEmpty(CodDominio) Then Exit Sub
			If String.IsNullOrEmpty(CodAzienda) Then Exit Sub

			Dim DatePresent As DateTime = DateTime.Now
			Dim TimePresent As Integer = DatePresent.Hour * 10000 + DatePresent.Minute * 100 + DatePresent.Second
			If TSyncIni = 0 Or TSyncFin = 0 Or TimePresent < TSyncIni Or TimePresent > TSyncFin Then Exit Sub

			' Same throttle as FatSdiSync: due when now > ReWiDeTime + TSyncInt seconds, with the
			' timestamp set before the call so a failure waits a full interval.
			Dim DateSync As DateTime = Azienda.ReWiDeTime.Add(New TimeSpan(0, 0, TSyncInt))
			If DateTime.Compare(DatePresent, DateSync) > 0 Then
				Azienda.ReWiDeTime = DatePresent
				Dim PlusServiceReWiDe As New GoPlusServiceReWiDe(Azienda, m_Debug, EventLog)
				PlusServiceReWiDe.ReWiDeSync()
				If m_Debug Then EventLog.WriteEntry("ReWiDeSync (" & Azienda.NomeDb & ") - OK")
			End If

		Catch ex As Exception
			EventLog.WriteEntry("ReWiDeSync (" & Azienda.NomeDb & ") - Errore " & ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Sends the ReWiDe stock-check mail. Scheduling is left to CheckExecService, with no time
	''' window or interval. Recipient, subject and body come from the mail-service row for this
	''' ServiceId.
	''' </summary>
	Private Sub ReWiDeMailControlloEsistenzePlusReWiDe(ByRef Azienda As GoAzienda)

		Try
			If m_Debug Then EventLog.WriteEntry("ReWiDeMailControlloEsistenzePlusReWiDe (" & Azienda.NomeDb & ") - Start")

			Const ServiceId As Int16 = GoServiceId.ReWiDeMailControlloEsistenzePlusReWiDe
			If CheckExecService(Azienda, ServiceId) = False Then Exit Sub

			Dim MailTo As String = ""
			Dim MailObj As String = ""
			Dim MailMsg As String = ""
			Using SqlConn As New SqlConnection(Azienda.ConnectionStringAzienda)
				SqlConn.Open()
				Using SqlComm As New SqlClient.SqlCommand("sp_MailService_Key", SqlConn)
					SqlComm.CommandType = CommandType.StoredProcedure
					SqlComm.CommandTimeout = Azienda.CommandTimeout
					With SqlComm
						.Parameters.Add("ServiceId", SqlDbType.SmallInt)
						.Parameters("ServiceId").Direction = ParameterDirection.Input
						.Parameters("ServiceId").Value = ServiceId
						Dim GoDataReader As SqlClient.SqlDataReader = .ExecuteReader
						If GoDataReader.Read Then
							MailTo = GoDataReader("MailTo").ToString.Trim
							MailObj = GoDataReader("MailObj").ToString.Trim
							MailMsg = GoDataReader("MailMsg").ToString.Trim
						End If
						GoDataReader.Close()
					End With
				End Using
			End Using
			' No row or a blank recipient means no mail.
			If MailTo = "" Then Exit Sub

			Dim UrlSync As String = ""
			Dim CodUtente As String = ""
			Dim PswUtente As String = ""
			Dim CodDominio As String = ""
			Dim CodAzienda As String = ""
			Using SqlConn As New SqlConnection(Azienda.ConnectionStringAzienda)
				SqlConn.Open()
				Using SqlComm As New SqlClient.SqlCommand("sp_ParamRwd_Key", SqlConn)
					SqlComm.CommandType = CommandType.StoredProcedure
					Dim GoDataReader As SqlClient.SqlDataReader = SqlComm.ExecuteReader
					If GoDataReader.Read Then
						UrlSync = GoDataReader("Url").ToString.Trim
						CodUtente = GoDataReader("CodUtente").ToString.Trim
						PswUtente = GoDataReader("PswUtente").ToString.Trim
						CodDominio = GoDataReader("CodDominio").ToString.Trim
						CodAzienda = GoDataReader("CodAzienda").ToString.Trim
					End If
					GoDataReader.Close()
				End Using
			End Using
			' Unlike ReWiDeSync, CodDominio is not required here.
			If String.IsNullOrEmpty(UrlSync) Then Exit Sub
			If String.IsNullOrEmpty(CodUtente) Then Exit Sub
			If String.IsNullOrEmpty(PswUtente) Then Exit Sub
			If String.IsNullOrEmpty(CodAzienda) Then Exit Sub

			Dim PlusServiceReWiDe As New GoPlusServiceReWiDe(Azienda, m_Debug, EventLog)
			PlusServiceReWiDe.MailControlloEsistenzePlusReWiDe(MailTo, MailObj, MailMsg)

			If m_Debug Then EventLog.WriteEntry("ReWiDeMailControlloEsistenzePlusReWiDe (" & Azienda.NomeDb & ") - OK")
		Catch ex As Exception
			EventLog.WriteEntry("ReWiDeMailControlloEsistenzePlusReWiDe (" & Azienda.NomeDb & ") - Errore " & ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Mails the company's program errors. It takes the mail settings, has
	''' sp_CheckErrors_ElaboraMail prepare errors under a fixed host id, and optionally runs check
	''' 09 in a child process. It then builds an HTML table from sp_CheckErrors_Key, mails it if it
	''' has rows, and finally deletes the rows with sp_CheckErrors_Del.
	''' </summary>
	Private Sub MailErroriProgramma(ByRef Azienda As GoAzienda)
		Try
			' Milliseconds for WaitForExit: 3,600,000 ms is one hour.
			Const TimeOut As Integer = 3600000
			If m_Debug Then EventLog.WriteEntry("MailErroriProgramma (" & Azienda.NomeDb & ") - Start")

			Const ServiceId As Int16 = GoServiceId.ErroriProgramma
			If CheckExecService(Azienda, ServiceId) = False Then Exit Sub

			' Captured once at the start, so subject and body show the same date even if the run
			' crosses midnight.
			Dim DateAnnoMeseGiorno As Integer = DateToGoData(Now)

			'Parametri mail
			Dim MailTo As String = ""
			Dim MailObj As String = ""
			Dim MailMsg As String = ""
			Dim Utente As String = ""
			Dim Check09 As Boolean = False
			Using SqlConn As New SqlConnection(Azienda.ConnectionStringAzienda)
				SqlConn.Open()
				Using SqlComm As New SqlClient.SqlCommand("sp_MailService_Key", SqlConn)
					SqlComm.CommandType = CommandType.StoredProcedure
					SqlComm.CommandTimeout = Azienda.CommandTimeout
					With SqlComm
						.Parameters.Add("ServiceId", SqlDbType.SmallInt)
						.Parameters("ServiceId").Direction = ParameterDirection.Input
						.Parameters("ServiceId").Value = ServiceId
						Dim GoDataReader As SqlClient.SqlDataReader = .ExecuteReader
						If GoDataReader.Read Then
							MailTo = GoDataReader("MailTo").ToString.Trim
							MailObj = GoDataReader("MailObj").ToString.Trim
							MailMsg = GoDataReader("MailMsg").ToString.Trim
							Utente = GoDataReader("Utente").ToString.Trim
							Check09 = GoDataReader("Check09")
						End If
						GoDataReader.Close()
					End With
				End Using
			End Using
			If String.IsNullOrEmpty(MailTo) Then Exit Sub
			' A user is required even when Check09 is off.
			If String.IsNullOrEmpty(Utente) Then Exit Sub

			'Aggiornamento errori programmi
			Dim HostId As String
			' Twelve characters to fit the Char(12) parameters. The same id ties together the
			' prepare, read and delete procedures and the rows the helper program writes for check
			' 09.
			HostId = "ZZZZZZZZZZZZ"
			Using SqlConn As New SqlConnection(Azienda.ConnectionStringAzienda)
				SqlConn.Open()
				Using SqlComm As New SqlClient.SqlCommand("sp_CheckErrors_ElaboraMail", SqlConn)
					SqlComm.CommandType = CommandType.StoredProcedure
					SqlComm.CommandTimeout = Azienda.CommandTimeout
					With SqlComm
						.Parameters.Add("HostId", SqlDbType.Char, 12)
						.Parameters("HostId").Direction = ParameterDirection.Input
						.Parameters("HostId").Value = HostId
						.ExecuteNonQuery()
					End With
				End Using
			End Using

			'Aggiornamento tabella notifiche date su 09 (con utente) da Dogane
			If Check09 Then
				Dim Arguments As String = ""
				' Comma-separated arguments parsed by the helper: task, debug flag, company, user,
				' e.g. Debug on, company "A01", user "USR" gives "001,1,A01,USR".
				Arguments = Arguments & "001" & ","
				Arguments = Arguments & IIf(Azienda.Debug, "1", "0") & ","
				Arguments = Arguments & Azienda.Azienda & ","
				Arguments = Arguments & Utente
				Dim ProcessoGoPlusService As New Process
				With ProcessoGoPlusService
					With .StartInfo
						.FileName = "GoPlusServiceApp.exe"
						' The helper runs with the service's own folder as its working directory,
						' without a window or shell.
						.WorkingDirectory = My.Application.Info.DirectoryPath
						.Arguments = Arguments
						.CreateNoWindow = True
						.UseShellExecute = False
					End With
					.Start()
					' Waits at most one hour, then kills the helper if it is still running. The
					' exit code is not read, so the mail step proceeds either way.
					.WaitForExit(TimeOut)

					If .HasExited = False Then
						.Kill()
					End If
					.Close()
				End With
			End If

			'Invio della mail
			Dim GoMailReport As New GoMailReport.GoMailReport
			' "[DATA]" in the configured subject and body is replaced with the run date formatted
			' by GoMailReport.
			MailObj = MailObj.Replace("[DATA]", GoMailReport.GoDataToText(DateAnnoMeseGiorno))
			MailMsg = MailMsg.Replace("[DATA]", GoMailReport.GoDataToText(DateAnnoMeseGiorno))

			GoMailReport.ConnectionString = m_ConnectionString
			GoMailReport.DataBaseName = Azienda.NomeDb
			GoMailReport.Title = MailObj
			GoMailReport.Message = MailMsg
			GoMailReport.TableWidth = "1200px"
			' A single column, DesErrore, titled "Errore", spanning the full table width.
			GoMailReport.TableColumnAdd(New GoMailReportColumn("DesErrore", "Errore", "100%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			GoMailReport.TableTitleBackColor = "#dc143c"
			GoMailReport.TableTitleForeColor = "#ffffff"
			GoMailReport.TableRowBackColor = "#f7f7f7"
			GoMailReport.TableRowForeColor = "#000000"
			' The host id is embedded in the query text, which GoMailReport runs against the
			' company database set just above.
			GoMailReport.Query = "sp_CheckErrors_Key '" & HostId & "'"
			GoMailReport.ReportHtmlExecuteQuery()
			' The row count is used as a condition: any nonzero count sends the mail, and zero
			' sends nothing.
			If GoMailReport.QueryHtmlRowsCount Then
				MailSend(Azienda, "", "", MailTo, "", "", MailObj, GoMailReport.HtmlText, "", "", 0)
			End If

			'Cancella gli errori appena visualizzati
			Using SqlConn As New SqlConnection(Azienda.ConnectionStringAzienda)
				SqlConn.Open()
				Using SqlComm As New SqlClient.SqlCommand("sp_CheckErrors_Del", SqlConn)
					SqlComm.CommandType = CommandType.StoredProcedure
					SqlComm.CommandTimeout = Azienda.CommandTimeout
					With SqlComm
						.Parameters.Add("HostId", SqlDbType.Char, 12)
						.Parameters("HostId").Direction = ParameterDirection.Input
						.Parameters("HostId").Value = HostId
						.ExecuteNonQuery()
					End With
				End Using
			End Using

		Catch ex As Exception
			EventLog.WriteEntry("MailErroriProgramma (" & Azienda.NomeDb & ") - Errore " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Dispatches five report mails, each gated independently by its own CheckExecService call, in
	''' fixed order; a failed gate skips only that report.
	''' </summary>
	Private Sub MailPrisaViaReport(ByRef Azienda As GoAzienda)

		If CheckExecService(Azienda, GoServiceId.PrisaViaReportFatturatoAnnualeClientiVolumeValore) Then
			MailPrisaViaReportFatturatoAnnualeClientiVolumeValore(Azienda)
		End If

		If CheckExecService(Azienda, GoServiceId.PrisaViaReportAnalisiFatturatoAnnualeClienti) Then
			MailPrisaViaReportAnalisiFatturatoAnnualeClienti(Azienda)
		End If

		If CheckExecService(Azienda, GoServiceId.PrisaViaReportFatturatoAnnualeAgentiVolumeValore) Then
			MailPrisaViaReportFatturatoAnnualeAgentiVolumeValore(Azienda)
		End If

		If CheckExecService(Azienda, GoServiceId.PrisaViaReportAnalisiFatturatoIreneVolumeValore) Then
			MailPrisaViaReportAnalisiFatturatoIreneVolumeValore(Azienda)
		End If

		If CheckExecService(Azienda, GoServiceId.PrisaViaReportFatturatoMensileClienti) Then
			MailPrisaViaReportFatturatoMensileClienti(Azienda)
		End If

	End Sub

End Class
