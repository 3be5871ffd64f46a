' Builds and e-mails daily HTML reports for one company: anomalous sales, logins to the main
' application, logins from the web portal, and employee activity times. Each routine first asks
' CheckExecService whether its service id is due and stops on 0. It then reads recipients, subject
' and message from the company database and stops if there is no recipient. Next it fills a
' GoMailReport with layout, columns and a query (stored procedure or SQL text) and runs it. The
' mail is sent through MailSend only when the report returned rows, and failures inside the Try
' are written to the event log.
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Data.SqlClient

Partial Public Class GoPlusService

    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Sends the anomalous-sales report. It picks one of two column layouts from GetTpPersPrg, and
    ''' both layouts run the same stored procedure.
    ''' </summary>
    Private Sub MailControlloVendutoAnomalo(ByRef Azienda As GoAzienda)

        Try

            If m_Debug Then EventLog.WriteEntry("MailControlloVendutoAnomalo (" + Azienda.NomeDb + ") - Start")

            ' The same id is passed to CheckExecService and to sp_MailService_Key, so the schedule
            ' check and the mail settings refer to one service.
            Dim wServiceId As Int16 = 17

            'controllo se il servizio in questione va eseguito su questa azienda
            Dim wServiceIsDue As Int32 = CheckExecService(Azienda, wServiceId)
            ' 0 means not due, and any other value carries on. The check sits inside the Try here,
            ' so an exception from it is logged rather than passed to the caller.
            If wServiceIsDue = 0 Then Exit Sub

            ' Now is read only once, so the subject, the message and the report all show the same
            ' day even if the run crosses midnight.
            Dim wDate As Int32 = DateToGoData(Now)

            ' Empty defaults mean that when sp_MailService_Key returns no row, wMailTo stays ""
            ' and the method exits below.
            Dim wMailSmtpUser As String = ""
            Dim wMailTo As String = ""
            Dim wMailObj As String = ""
            Dim wMailMsg As String = ""

            'LEGGO I DESTINATARI MAIL DA MAILSERVICEKEY ------------------
            Using cn As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)

                cn.Open()

                Using cmdMailService As New SqlClient.SqlCommand("sp_MailService_Key", cn)

                    cmdMailService.CommandType = CommandType.StoredProcedure

                    cmdMailService.CommandTimeout = Azienda.CommandTimeout

                    With cmdMailService
                        ' SmallInt matches the Int16 service id.
                        .Parameters.Add("ServiceId", SqlDbType.SmallInt)
                        .Parameters("ServiceId").Direction = ParameterDirection.Input
                        .Parameters("ServiceId").Value = wServiceId
                    End With

                    Dim MailServiceReader As SqlClient.SqlDataReader = cmdMailService.ExecuteReader()

                    ' Only the first row is read. A NULL column becomes DBNull, whose ToString is
                    ' "", so a NULL MailTo also leads to the exit below.
                    If MailServiceReader.Read Then
                        wMailSmtpUser = MailServiceReader("MailSmtpUser").ToString.Trim
                        wMailTo = MailServiceReader("MailTo").ToString.Trim
                        wMailObj = MailServiceReader("MailObj").ToString.Trim
                        wMailMsg = MailServiceReader("MailMsg").ToString.Trim
                    End If

                    MailServiceReader.Close()

                End Using

            End Using

            ' With no recipient the report query never runs, which avoids a database hit nobody
            ' would receive.
            If wMailTo = "" Then Exit Sub

            Dim FrmTotali As New GoMailReport.GoMailReport

            ' Replace is case-sensitive, so only the exact token [DATA] in the stored subject and
            ' message is swapped for the formatted date.
            wMailObj = wMailObj.Replace("[DATA]", FrmTotali.GoDataToText(wDate))
            wMailMsg = wMailMsg.Replace("[DATA]", FrmTotali.GoDataToText(wDate))

            ' The comparison with "MARK" is exact and case-sensitive; any other value, including
            ' "", takes the general layout.
            Dim tpPersonalizzazione As String = GetTpPersPrg(Azienda)

            If tpPersonalizzazione = "MARK" Then
                FrmTotali.ConnectionString = m_ConnectionString
                FrmTotali.DataBaseName = Azienda.NomeDb
                FrmTotali.Title = wMailObj
                FrmTotali.Message = wMailMsg
                ' The table is a fixed 1200px wide, and the column widths below are percentages of
                ' it.
                FrmTotali.TableWidth = "1200px"
                FrmTotali.TableTitleBackColor = "#33be71"
                FrmTotali.TableTitleForeColor = "#ffffff"

                ' Column widths here add up to 100% (7+5+3+3+10+10+25+2+8+10+10+7). Keep that
                ' total when a column is added or resized.
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("YDocTxt", "Numero documento", "7%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DDoc", "Data", "5%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("Riga", "Riga", "3%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("JConto", "Cliente", "3%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesMarca", "Brand", "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("Ca", "Codice articolo", "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesArt", "Descrizione", "25%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("Um", "UM", "2%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("Qt", "Quantità", "8%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:Um", True, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("PzNetto", "Prezzo vendita", "10%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "P:JValuta", True, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("PzUltAcq", "Prezzo ultimo acquisto", "10%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "P:JValuta", True, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("MarginePzUltAcq", "% Margine prezzo ultimo acquisto", "7%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "2", False, "", "", False, "", False, "", 0))

                ' Both branches use this procedure, so it must return every field named by either
                ' layout: DDoc, JConto and DesMarca here, and YFatTxt, PzMedAcq, PzListino and
                ' their margins in the other branch.
                FrmTotali.Query = "sp_MailProc_CheckVenAnomalo"

                ' HtmlText and QueryHtmlRowsCount are read only after this call, which runs the
                ' query and builds the HTML.
                FrmTotali.ReportHtmlExecuteQuery()

            Else
                ' Same header settings as the MARK layout; only the column set differs.
                FrmTotali.ConnectionString = m_ConnectionString
                FrmTotali.DataBaseName = Azienda.NomeDb
                FrmTotali.Title = wMailObj
                FrmTotali.Message = wMailMsg
                FrmTotali.TableWidth = "1200px"
                FrmTotali.TableTitleBackColor = "#33be71"
                FrmTotali.TableTitleForeColor = "#ffffff"

                ' Widths add up to 100% here as well (7+2+7+10+20+2+8+8+8+8+8+4+4+4).
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("YDocTxt", "Numero documento", "7%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("Riga", "Riga", "2%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("YFatTxt", "Numero fattura", "7%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("Ca", "Codice articolo", "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesArt", "Descrizione", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("Um", "UM", "2%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("Qt", "Quantità", "8%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:Um", True, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("PzNetto", "Prezzo", "8%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "P:JValuta", True, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("PzMedAcq", "Prezzo medio acquisto", "8%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "P:JValuta", True, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("PzUltAcq", "Prezzo ultimo acquisto", "8%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "P:JValuta", True, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("PzListino", "Prezzo listino", "8%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "P:JValuta", True, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("MarginePzMedAcq", "% Margine prezzo medio acquisto", "4%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "2", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("MarginePzUltAcq", "% Margine prezzo ultimo acquisto", "4%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "2", False, "", "", False, "", False, "", 0))
                FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("MarginePzListino", "% Margine prezzo listino", "4%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "2", False, "", "", False, "", False, "", 0))

                FrmTotali.Query = "sp_MailProc_CheckVenAnomalo"

                FrmTotali.ReportHtmlExecuteQuery()
            End If

            'invio mail
            If FrmTotali.QueryHtmlRowsCount <> 0 Then
                ' Only this routine passes the SMTP user read from sp_MailService_Key; the other
                ' three pass "".
                MailSend(Azienda, wMailSmtpUser, "", wMailTo, "", "", wMailObj, FrmTotali.HtmlText, "", "", 0)
            End If

            If m_Debug Then EventLog.WriteEntry("MailControlloVendutoAnomalo (" + Azienda.NomeDb + ") - OK")

        Catch ex As Exception

            ' Only the exception message is logged and nothing is rethrown, so the caller goes on
            ' with its next work.
            EventLog.WriteEntry("MailControlloVendutoAnomalo (" + Azienda.NomeDb + ") - Errore " + ex.Message)

        End Try

    End Sub

	''' <summary>
	''' Sends the list of today's logins to the main application, read with inline SQL from the Plus
	''' database tables.
	''' </summary>
	Private Sub MailAccessiPlus(ByRef Azienda As GoAzienda)

		' The due check runs before the Try, so an exception from CheckExecService here reaches
		' the caller instead of the event log.
		Dim wServiceId As Int16 = 2
		'controllo se il servizio in questione va eseguito su questa azienda
		Dim wServiceIsDue As Int32 = CheckExecService(Azienda, wServiceId)
		If wServiceIsDue = 0 Then Exit Sub

		Try

			If m_Debug Then EventLog.WriteEntry("MailAccessiPlus (" + Azienda.NomeDb + ") - Start")

			Dim wDate As Int32 = DateToGoData(Now)

			Dim wMailTo As String = ""
			Dim wMailObj As String = ""
			Dim wMailMsg As String = ""

			'LEGGO I DESTINATARI MAIL DA MAILSERVICEKEY ------------------
			Using cn As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)

				cn.Open()

				Using cmdMailService As New SqlClient.SqlCommand("sp_MailService_Key", cn)

					cmdMailService.CommandType = CommandType.StoredProcedure

					cmdMailService.CommandTimeout = Azienda.CommandTimeout

					With cmdMailService
						.Parameters.Add("ServiceId", SqlDbType.SmallInt)
						.Parameters("ServiceId").Direction = ParameterDirection.Input
						' The literal 2 equals wServiceId; if the id changes, both places must
						' change together or the settings will belong to another service.
						.Parameters("ServiceId").Value = 2
					End With

					Dim MailServiceReader As SqlClient.SqlDataReader = cmdMailService.ExecuteReader()

					' No MailSmtpUser is read here, which matches the empty SMTP user passed to
					' MailSend.
					If MailServiceReader.Read Then
						wMailTo = MailServiceReader("MailTo").ToString.Trim
						wMailObj = MailServiceReader("MailObj").ToString.Trim
						wMailMsg = MailServiceReader("MailMsg").ToString.Trim
					End If

					MailServiceReader.Close()

				End Using

			End Using

			If wMailTo = "" Then Exit Sub

			Dim FrmTotali As New GoMailReport.GoMailReport

			' The tables are named with three-part Plus.dbo names, so the query reads them
			' whatever database DataBaseName selects.
			Dim Sql As String = ""

			Sql += "SELECT    Utenti.DesUtente," & vbCrLf
			Sql += "          Aziende.RagSoc," & vbCrLf
			Sql += "          UtentiAccessi.DAccesso," & vbCrLf
			Sql += "          UtentiAccessi.OraAccesso," & vbCrLf
			Sql += "          UtentiAccessi.DesMenu" & vbCrLf
			Sql += "FROM      Plus.dbo.UtentiAccessi AS UtentiAccessi" & vbCrLf
			Sql += "INNER     JOIN Plus.dbo.Utenti   AS Utenti  ON Utenti.Utente   = UtentiAccessi.Utente" & vbCrLf
			Sql += "INNER     JOIN Plus.dbo.Aziende  AS Aziende ON Aziende.Azienda = UtentiAccessi.Azienda" & vbCrLf
			' wDate is an Int32, so its text is a plain number literal compared with DAccesso,
			' which limits the list to today's logins.
			Sql += "WHERE     UtentiAccessi.DAccesso = " & wDate.ToString & vbCrLf
			' Rows are grouped by user, then company, then in time order within each pair.
			Sql += "ORDER BY UtentiAccessi.Utente, UtentiAccessi.Azienda, UtentiAccessi.OraAccesso"

			' Only the message gets the date; the subject goes out exactly as stored.
			wMailMsg = wMailMsg.Replace("[DATA]", FrmTotali.GoDataToText(wDate))
			FrmTotali.ConnectionString = m_ConnectionString
			FrmTotali.DataBaseName = Azienda.NomeDb
			FrmTotali.Title = wMailObj
			FrmTotali.Message = wMailMsg
			' 900px table; the widths 20+20+10+10+40 add up to 100%.
			FrmTotali.TableWidth = "900px"
			' Each first argument matches a column in the SELECT above, so renaming a selected
			' column means renaming its key here.
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesUtente", "Utente", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Azienda", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DAccesso", "Data", "10%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("OraAccesso", "Ora", "10%", GoMailReport.GoMailReportColumn.eVarType.VarTimeLong, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesMenu", "Applicazione", "40%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			' The same Query property takes SQL text here and a procedure name in the other
			' routines.
			FrmTotali.Query = Sql
			FrmTotali.ReportHtmlExecuteQuery()

			'invio mail
			If FrmTotali.QueryHtmlRowsCount <> 0 Then
				MailSend(Azienda, "", "", wMailTo, "", "", wMailObj, FrmTotali.HtmlText, "", "", 0)
			End If

			If m_Debug Then EventLog.WriteEntry("MailAccessiPlus (" + Azienda.NomeDb + ") - OK")

		Catch ex As Exception

			EventLog.WriteEntry("MailAccessiPlus (" + Azienda.NomeDb + ") - Errore " + ex.Message)

		End Try

	End Sub

	''' <summary>
	''' Sends the list of today's web-portal visits by customers and suppliers, with their search,
	''' insert and download counts.
	''' </summary>
	Private Sub MailAccessiPlusWeb(ByRef Azienda As GoAzienda)

		' As in MailAccessiPlus, the due check is outside the Try, so its exceptions are not
		' logged here.
		Dim wServiceId As Int16 = 3
		'controllo se il servizio in questione va eseguito su questa azienda
		Dim wServiceIsDue As Int32 = CheckExecService(Azienda, wServiceId)
		If wServiceIsDue = 0 Then Exit Sub

		Try

			If m_Debug Then EventLog.WriteEntry("MailAccessiPlusWeb (" + Azienda.NomeDb + ") - Start")


			Dim wDate As Int32 = DateToGoData(Now)

			Dim wMailTo As String = ""
			Dim wMailObj As String = ""

			'sp_param web
			Using cn As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)
				cn.Open()

				Using cmdParam As New SqlClient.SqlCommand("sp_ParamWeb_Key", cn)
					cmdParam.CommandType = CommandType.StoredProcedure

					cmdParam.CommandTimeout = Azienda.CommandTimeout

					Dim paramreader As SqlClient.SqlDataReader = cmdParam.ExecuteReader()

					If paramreader.Read Then
						wMailTo = paramreader("ReportMailTo").ToString.Trim
						wMailObj = paramreader("ReportMailObj").ToString.Trim
					End If
					paramreader.Close()
				End Using
			End Using

			' An empty ReportMailTo, or a missing row, ends the routine before any query runs.
			If wMailTo = "" Then Exit Sub

			Dim FrmTotali As New GoMailReport.GoMailReport

			Dim Sql As String = ""
			' CliFor is joined on the pair TpConto and JConto, so each statistics row gets the
			' name and city of exactly that account.
			Sql += "SELECT    CliFor.RagSoc," & vbCrLf
			Sql += "          CliFor.Citta," & vbCrLf
			Sql += "          CliForWebStat.DAccesso," & vbCrLf
			Sql += "          CliForWebStat.OraAccesso," & vbCrLf
			Sql += "          CliForWebStat.UserIp," & vbCrLf
			Sql += "          CliForWebStat.NRicArt," & vbCrLf
			Sql += "          CliForWebStat.NRicDdt," & vbCrLf
			Sql += "          CliForWebStat.NRicFat," & vbCrLf
			Sql += "          CliForWebStat.NRicOfc," & vbCrLf
			Sql += "          CliForWebStat.NRicOcl," & vbCrLf
			Sql += "          CliForWebStat.NInsOfc," & vbCrLf
			Sql += "          CliForWebStat.NInsOcl," & vbCrLf
			Sql += "          CliForWebStat.NScaAll" & vbCrLf
			Sql += "FROM      CliForWebStat" & vbCrLf
			Sql += "INNER     JOIN CliFor" & vbCrLf
			Sql += "ON        CliFor.TpConto = CliForWebStat.TpConto" & vbCrLf
			Sql += "AND       CliFor.JConto  = CliForWebStat.JConto" & vbCrLf
			' Only visits dated today are listed, and they are ordered by time of access.
			Sql += "WHERE     CliForWebStat.DAccesso = " & wDate.ToString & vbCrLf
			Sql += "ORDER BY OraAccesso"

			' Only the subject takes the date, and Message is never set, so the mail carries the
			' title and table only.
			wMailObj = wMailObj.Replace("[DATA]", FrmTotali.GoDataToText(wDate))

			FrmTotali.ConnectionString = m_ConnectionString
			FrmTotali.DataBaseName = Azienda.NomeDb
			FrmTotali.Title = wMailObj
			' 1200px table; widths 20+11+7+7+7 plus eight counters at 6% each add up to 100%.
			FrmTotali.TableWidth = "1200px"
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Ragione sociale", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("Citta", "Città", "11%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DAccesso", "Data", "7%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
			' OraAccesso is shown as a string here but as VarTimeLong in MailAccessiPlus, so the
			' two reports may render the time differently.
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("OraAccesso", "Ora", "7%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("UserIp", "IP", "7%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("NRicArt", "Numero ricerche articoli", "6%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("NRicDdt", "Numero ricerche DDT", "6%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("NRicFat", "Numero ricerche fatture", "6%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("NRicOfc", "Numero ricerche preventivi", "6%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("NRicOcl", "Numero ricerche ordini", "6%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("NInsOfc", "Numero inserimenti preventivi", "6%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("NInsOcl", "Numero inserimenti ordini", "6%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("NScaAll", "Numero scarico allegati", "6%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
			FrmTotali.Query = Sql
			FrmTotali.ReportHtmlExecuteQuery()

			'invio mail
			If FrmTotali.QueryHtmlRowsCount <> 0 Then
				MailSend(Azienda, "", "", wMailTo, "", "", wMailObj, FrmTotali.HtmlText, "", "", 0)
			End If

			If m_Debug Then EventLog.WriteEntry("MailAccessiPlusWeb (" + Azienda.NomeDb + ") - OK")

		Catch ex As Exception

			EventLog.WriteEntry("MailAccessiPlusWeb (" + Azienda.NomeDb + ") - Errore " + ex.Message)

		End Try

	End Sub

	''' <summary>
	''' Sends today's activity times per employee and job. Before building the report it asks
	''' sp_TimePresenze_Exists whether any activity exists.
	''' </summary>
	Private Sub MailTimeAttivita(ByRef Azienda As GoAzienda)

		Try

			If m_Debug Then EventLog.WriteEntry("MailTimeAttivita (" + Azienda.NomeDb + ") - Start")

			' Here the due check is inside the Try, so its failures are logged.
			Dim wServiceId As Int16 = 18
			'controllo se il servizio in questione va eseguito su questa azienda
			Dim wServiceIsDue As Int32 = CheckExecService(Azienda, wServiceId)
			If wServiceIsDue = 0 Then Exit Sub

			Dim wMailTo As String = ""
			Dim wMailObj As String = ""
			Dim wMailMsg As String = ""

			Dim wDate As Int32 = DateToGoData(Now)

			'LEGGO I DESTINATARI MAIL DA MAILSERVICEKEY ------------------
			Using cn As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)

				cn.Open()

				Using cmdMailService As New SqlClient.SqlCommand("sp_MailService_Key", cn)

					cmdMailService.CommandType = CommandType.StoredProcedure

					cmdMailService.CommandTimeout = Azienda.CommandTimeout

					With cmdMailService
						.Parameters.Add("ServiceId", SqlDbType.SmallInt)
						.Parameters("ServiceId").Direction = ParameterDirection.Input
						.Parameters("ServiceId").Value = wServiceId
					End With

					Dim MailServiceReader As SqlClient.SqlDataReader = cmdMailService.ExecuteReader()

					If MailServiceReader.Read Then
						wMailTo = MailServiceReader("MailTo").ToString.Trim
						wMailObj = MailServiceReader("MailObj").ToString.Trim
						wMailMsg = MailServiceReader("MailMsg").ToString.Trim
					End If

					MailServiceReader.Close()

				End Using

			End Using

			' No recipient means neither the existence check nor the report runs.
			If wMailTo = "" Then Exit Sub

			' Stays False unless the procedure reports activity, so a failed check never leads to
			' a mail.
			Dim ExistsAttivita As Boolean = False

			'CONTROLLO Dipendente con Attività nella giornata selezionata
			Using cn As New SqlClient.SqlConnection(Azienda.ConnectionStringAzienda)

				cn.Open()

				Using cmdTeco As New SqlClient.SqlCommand("sp_TimePresenze_Exists", cn)

					cmdTeco.CommandType = CommandType.StoredProcedure
					cmdTeco.CommandTimeout = Azienda.CommandTimeout

					With cmdTeco
						' DReg receives today's date in the same Int32 form used in the report.
						.Parameters.Add("DReg", SqlDbType.Int)
						.Parameters("DReg").Direction = ParameterDirection.Input
						.Parameters("DReg").Value = wDate
						' Exists is an output bit read after ExecuteNonQuery. If it comes back
						' NULL, CBool throws and the Catch logs it.
						.Parameters.Add("Exists", SqlDbType.Bit)
						.Parameters("Exists").Direction = ParameterDirection.Output
						.ExecuteNonQuery()
						ExistsAttivita = CBool(.Parameters("Exists").Value)
					End With

				End Using

			End Using

			' With no activity today the report is skipped, which saves running
			' sp_MailProc_TimeAttivita.
			If Not ExistsAttivita Then Exit Sub

			Dim FrmTotali As New GoMailReport.GoMailReport

			wMailObj = wMailObj.Replace("[DATA]", FrmTotali.GoDataToText(wDate))
			wMailMsg = wMailMsg.Replace("[DATA]", FrmTotali.GoDataToText(wDate))
			FrmTotali.ConnectionString = m_ConnectionString
			FrmTotali.DataBaseName = Azienda.NomeDb
			FrmTotali.Title = wMailObj
			FrmTotali.Message = wMailMsg
			FrmTotali.TableWidth = "1200px"

			' Widths 15+15+15+15+30+10 add up to 100% of the 1200px table.
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesResponsabile", "Responsabile", "15%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesDipendente", "Dipendente", "15%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesFornitore", "Fornitore", "15%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("NumCommessa", "N.commessa", "15%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesCommessa", "Commessa", "30%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
			' TAttivita uses VarTimeShort, unlike the login reports, which use VarTimeLong or
			' plain strings.
			FrmTotali.TableColumnAdd(New GoMailReport.GoMailReportColumn("TAttivita", "Attività", "10%", GoMailReport.GoMailReportColumn.eVarType.VarTimeShort, "", False, "", "", False, "", False, "", 0))

			' The existence check passes the date as DReg, but here no parameters are set on the
			' report, so any date filter is up to this procedure and GoMailReport.
			FrmTotali.Query = "sp_MailProc_TimeAttivita"

			FrmTotali.ReportHtmlExecuteQuery()

			'invio mail
			If FrmTotali.QueryHtmlRowsCount <> 0 Then

				MailSend(Azienda, "", "", wMailTo, "", "", wMailObj, FrmTotali.HtmlText, "", "", 0)

			End If

			If m_Debug Then EventLog.WriteEntry("MailTimeAttivita (" + Azienda.NomeDb + ") - OK")

		Catch ex As Exception

			' Errors are logged with the routine and database name, so entries from different
			' companies can be told apart.
			EventLog.WriteEntry("MailTimeAttivita (" + Azienda.NomeDb + ") - Errore " + ex.Message)

		End Try

	End Sub


End Class
