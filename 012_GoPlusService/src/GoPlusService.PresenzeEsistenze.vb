' Runs four mail jobs for one company (GoAzienda): MailTimePresenze,
' MailEsistenzeNegativeGiornaliere, MailSottoScorta and MailControlloFatturazioneElettronica. Each
' job follows the same path. CheckExecService is called with a fixed service id, and a zero result
' stops the job. Recipient, subject and body text are then read from sp_MailService_Key or
' sp_MailService_KeyExt, and the job stops if no recipient comes back. Next, [DATA] in the texts
' is replaced with today's date, a GoMailReport HTML table is built from a stored procedure, and
' MailSend is called only when that table has rows. MailTimePresenze adds its own steps around the
' report: it checks for punches, builds work rows tagged with the host id, and deletes them
' afterwards. All jobs share m_Debug, m_ConnectionString and the service EventLog.
#Region " Imports "

Imports System.ServiceProcess
Imports System.Data.SqlClient

Imports GoMailReport

#End Region

Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

#Region " Presenze "

    ''' <summary>
    ''' Chains seven steps in a fixed order: the service gate, the mail settings, the existence
    ''' check, sp_TimeElabora_Crea, the report, the send, and sp_TimeElabora_Del. Any of the first
    ''' three steps can end the job early, and then nothing is created or deleted.
    ''' </summary>
    Private Sub MailTimePresenze(ByRef Azienda As GoAzienda)
        ' An exception in any step is written to the EventLog and the sub then returns normally,
        ' so the caller is never interrupted by one company's failure.
        Try
            ' Start and OK entries appear only when m_Debug is True. The error entry in the Catch
            ' is always written.
            If m_Debug = True Then
                EventLog.WriteEntry("MailPresenze (" & Azienda.NomeDb & ") - Start")
            End If

            Dim ServiceId As Short
            Dim TimbratureIns As Integer

            '********************************************************
            ' Parametri di ingresso
            '********************************************************
            ServiceId = 19

            ' Controllo esecuzione servizio
            If CheckExecService(Azienda, ServiceId) = 0 Then
                ' A zero from CheckExecService ends the job before any query runs. Any other value
                ' lets it continue.
                Exit Sub
            End If
            ' This is computed once, so the existence check, the create step and the [DATA] text
            ' all use the same day value, even if the run crosses midnight.
            TimbratureIns = DateToGoData(Now)

            Dim MailTo As String = ""
            Dim MailTitle As String = ""
            Dim MailMsg As String = ""
            Dim RecordFound As Boolean = False
            ' Read once and reused as HostId for the create step, the report query and the delete
            ' step. This single value is what ties those three calls to the same run.
            Dim MyHostId As String = GetHostId(Azienda)

            '********************************************************
            ' Recupera la mail
            '********************************************************
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                ' Only the first row is read, because Reader.Read is tested once. Any further rows
                ' for the service id are ignored.
                Using cmd As New SqlCommand("sp_MailService_Key", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout

                    With cmd
                        ' Set Input Parametro
                        .Parameters.Add("ServiceId", SqlDbType.SmallInt)
                        .Parameters("ServiceId").Direction = ParameterDirection.Input
                        .Parameters("ServiceId").Value = ServiceId
                    End With

                    ' Esegue il recordset
                    Dim Reader As SqlDataReader = cmd.ExecuteReader

                    ' Emetto i dati
                    If Reader.Read Then
                        ' DBNull.ToString gives an empty string and Trim removes blanks. So a
                        ' missing row, a null MailTo or an all-space MailTo all leave MailTo
                        ' empty.
                        MailTo = Reader("MailTo").ToString.Trim
                        MailTitle = Reader("MailObj").ToString.Trim
                        MailMsg = Reader("MailMsg").ToString.Trim
                    End If

                    ' Close reader
                    Reader.Close()
                End Using
            End Using
            ' Without a recipient there is nothing to send, so the job returns before touching the
            ' punch data.
            If MailTo = "" Then
                Exit Sub
            End If

            '********************************************************
            ' Verifica se ci sono timbrature da elaborare
            '********************************************************
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                ' Asks whether there is anything for day TimbratureIns. The answer comes back in
                ' the Exists output bit, not in a result set.
                Using cmd As New SqlCommand("sp_TimePresenze_Exists", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout

                    With cmd
                        ' Set Input Parametro
                        .Parameters.Add("DReg", SqlDbType.Int)
                        .Parameters("DReg").Direction = ParameterDirection.Input
                        .Parameters("DReg").Value = TimbratureIns

                        ' Esistenza
                        .Parameters.Add("Exists", SqlDbType.Bit)
                        .Parameters("Exists").Direction = ParameterDirection.Output

                        ' Execute non query
                        .ExecuteNonQuery()
                        ' If the procedure leaves Exists null, CBool throws, and control passes to
                        ' the Catch with an error entry in the log.
                        RecordFound = CBool(.Parameters("Exists").Value)
                    End With
                End Using
            End Using
            ' With no records the job ends here, so no work rows are created and none need
            ' deleting.
            If RecordFound = False Then
                Exit Sub
            End If

            '********************************************************
            ' Elabora i dati
            '********************************************************
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                ' Builds the work data under MyHostId for day TimbratureIns, with fixed values for
                ' TpProc, GgFestivo and TpOrdina. This step must finish before the report query
                ' that reads by the same host id.
                Using cmd As New SqlCommand("sp_TimeElabora_Crea", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout

                    With cmd
                        ' Set Input Parametro
                        .Parameters.Add("HostId", SqlDbType.Char, 12)
                        .Parameters("HostId").Direction = ParameterDirection.Input
                        .Parameters("HostId").Value = MyHostId

                        ' Set Tipo Procedimento
                        .Parameters.Add("TpProc", SqlDbType.Char, 1)
                        .Parameters("TpProc").Direction = ParameterDirection.Input
                        .Parameters("TpProc").Value = "1"

                        ' Set Date Registrazione
                        .Parameters.Add("DReg", SqlDbType.Int)
                        .Parameters("DReg").Direction = ParameterDirection.Input
                        .Parameters("DReg").Value = TimbratureIns

                        ' Set Date Festività
                        .Parameters.Add("GgFestivo", SqlDbType.Bit)
                        .Parameters("GgFestivo").Direction = ParameterDirection.Input
                        .Parameters("GgFestivo").Value = False

                        ' Ordinamento
                        .Parameters.Add("TpOrdina", SqlDbType.Char, 1)
                        .Parameters("TpOrdina").Direction = ParameterDirection.Input
                        .Parameters("TpOrdina").Value = "1"

                        ' Execute non query
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

            '********************************************************
            ' Prepara il report
            '********************************************************
            Dim rpt As New GoMailReport.GoMailReport
            ' The handler is attached before ReportHtmlExecuteQuery, so it is already in place
            ' when the report runs its query.
            AddHandler rpt.ReportHtmlRowQuery, AddressOf MailTimePresenzeReport_ReportHtmlRowQuery

            ' Imposta il titolo e il messaggio
            MailTitle = MailTitle.Replace("[DATA]", rpt.GoDataToText(TimbratureIns))
            MailMsg = MailMsg.Replace("[DATA]", rpt.GoDataToText(TimbratureIns))

            ' Set report parametri
            rpt.ConnectionString = m_ConnectionString
            rpt.DataBaseName = Azienda.NomeDb

            ' Parametri del report
            rpt.Title = MailTitle
            rpt.Message = MailMsg

            ' Definizione del report
            rpt.TableWidth = "1500px"
            ' Colours for the title row and the data rows of the table.
            rpt.TableTitleBackColor = "#5c9ea4"
            rpt.TableRowBackColor = "#fef8e2"

            ' Definizione della class da usare
            rpt.CssClassAdd(".reportrowtot {font-size: 12px; font-weight: normal; color: #000000; background-color: #e6e8ea; height: 18px;}")

            ' Definizione delle colonne
            rpt.TableColumnAdd(New GoMailReportColumn("DesDipendente", "Dipendente", "15%"))
            rpt.TableColumnAdd(New GoMailReportColumn("TReg", "Orario", "5%"))
            rpt.TableColumnAdd(New GoMailReportColumn("DesReg", "Op", "5%"))
            rpt.TableColumnAdd(New GoMailReportColumn("NumCommessa", "N.commessa", "5%"))
            rpt.TableColumnAdd(New GoMailReportColumn("DesCommessa", "Commessa", "14%"))
            rpt.TableColumnAdd(New GoMailReportColumn("TAttivita", "Attività inserita", "4%"))
            rpt.TableColumnAdd(New GoMailReportColumn("TRilevato", "Rilevato", "4%"))
            rpt.TableColumnAdd(New GoMailReportColumn("TDichiarato", "Attività", "4%"))
            rpt.TableColumnAdd(New GoMailReportColumn("TLavoro", "Lavoro", "4%"))
            rpt.TableColumnAdd(New GoMailReportColumn("TPausa", "Pausa", "4%"))
            rpt.TableColumnAdd(New GoMailReportColumn("TViaggio", "Viaggio", "4%"))
            rpt.TableColumnAdd(New GoMailReportColumn("TStraordinario", "Straordinario", "4%"))
            rpt.TableColumnAdd(New GoMailReportColumn("TAssenza", "Assenza", "4%"))
            rpt.TableColumnAdd(New GoMailReportColumn("DesAssenza", "Motivo assenza", "4%"))
            rpt.TableColumnAdd(New GoMailReportColumn("DAssenzaIni", "Assente dal", "4%"))
            rpt.TableColumnAdd(New GoMailReportColumn("DAssenzaFin", "al", "4%"))
            rpt.TableColumnAdd(New GoMailReportColumn("MsgErrore", "Errore", "12%"))

            ' Query di report
            rpt.Query = "sp_MailProc_TimePresenze '" & MyHostId.Replace("'", "''") & "'"

            ' Genera html
            rpt.ReportHtmlExecuteQuery()

            ' Invio se ci sono record da segnalare
            If rpt.QueryHtmlRowsCount <> 0 Then
                ' Only the recipient, the subject (MailTitle) and the report HTML are passed. The
                ' other text arguments are empty and the last one is 0.
                MailSend(Azienda, "", "", MailTo, "", "", MailTitle, rpt.HtmlText, "", "", 0)
            End If

            ' Detaches the row handler from rpt once the HTML has been generated.
            RemoveHandler rpt.ReportHtmlRowQuery, AddressOf MailTimePresenzeReport_ReportHtmlRowQuery

            '********************************************************
            ' Delete Elaborati di lavoro
            '********************************************************
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                ' Removes the work data created under MyHostId. This step runs only if every
                ' earlier step succeeded, because an exception jumps straight to the Catch and
                ' skips it.
                cn.Open()
                Using cmd As New SqlCommand("sp_TimeElabora_Del", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout

                    With cmd
                        ' Set Input Parametro
                        .Parameters.Add("HostId", SqlDbType.Char, 12)
                        .Parameters("HostId").Direction = ParameterDirection.Input
                        .Parameters("HostId").Value = MyHostId

                        ' Execute non query
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

            If m_Debug = True Then
                EventLog.WriteEntry("MailPresenze (" & Azienda.NomeDb & ") - OK")
            End If
        Catch ex As Exception
            ' The log entry carries the method label, the company's NomeDb and the exception
            ' message.
            EventLog.WriteEntry("MailPresenze (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handler for the report's ReportHtmlRowQuery event. CssClass is ByRef, so the value set here
    ''' reaches the report. When TpReg is not Z, CssClass keeps the value it arrived with.
    ''' </summary>
    Private Sub MailTimePresenzeReport_ReportHtmlRowQuery(ByRef Reader As SqlClient.SqlDataReader, ByRef CssClass As String)
        ' Imposta la class
        Select Case Reader("TpReg").ToString
            ' A Z row gets the grey reportrowtot style that CssClassAdd declared in
            ' MailTimePresenze.
            Case "Z" ' TotaleGiornata
                CssClass = "reportrowtot"
        End Select
    End Sub

#End Region

#Region " Esistenze negative giornaliere "

    ''' <summary>
    ''' Uses the same gate, mail settings and report pattern with service id 21. Its report query
    ''' takes no parameters, and it has no existence check and no cleanup step.
    ''' </summary>
    Private Sub MailEsistenzeNegativeGiornaliere(ByRef Azienda As GoAzienda)
        Try
            If m_Debug = True Then
                EventLog.WriteEntry("MailEsistenzeNegativeGiornaliere (" & Azienda.NomeDb & ") - Start")
            End If

            Dim ServiceId As Short
            Dim DDoc As Integer

            '********************************************************
            ' Parametri di ingresso
            '********************************************************
            ServiceId = 21

            ' Controllo esecuzione servizio
            If CheckExecService(Azienda, ServiceId) = 0 Then
                ' A zero from CheckExecService means the job must not run now.
                Exit Sub
            End If
            ' DDoc is used only to fill the [DATA] placeholder. The report query below does not
            ' receive it.
            DDoc = DateToGoData(Now)

            Dim MailTo As String = ""
            Dim MailTitle As String = ""
            Dim MailMsg As String = ""

            '********************************************************
            ' Recupera la mail
            '********************************************************
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                Using cmd As New SqlCommand("sp_MailService_Key", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout

                    With cmd
                        ' Set Input Parametro
                        .Parameters.Add("ServiceId", SqlDbType.SmallInt)
                        .Parameters("ServiceId").Direction = ParameterDirection.Input
                        .Parameters("ServiceId").Value = ServiceId
                    End With

                    ' Esegue il recordset
                    Dim Reader As SqlDataReader = cmd.ExecuteReader

                    ' Emetto i dati
                    If Reader.Read Then
                        MailTo = Reader("MailTo").ToString.Trim
                        MailTitle = Reader("MailObj").ToString.Trim
                        MailMsg = Reader("MailMsg").ToString.Trim
                    End If

                    ' Close reader
                    Reader.Close()
                End Using
            End Using
            ' A missing or blank recipient ends the job before the report is built.
            If MailTo = "" Then
                Exit Sub
            End If

            '********************************************************
            ' Prepara il report
            '********************************************************
            Dim rpt As New GoMailReport.GoMailReport

            ' Imposta il titolo e il messaggio
            MailTitle = MailTitle.Replace("[DATA]", rpt.GoDataToText(DDoc))
            MailMsg = MailMsg.Replace("[DATA]", rpt.GoDataToText(DDoc))

            ' Set report parametri
            rpt.ConnectionString = m_ConnectionString
            rpt.DataBaseName = Azienda.NomeDb

            ' Parametri del report
            rpt.Title = MailTitle
            rpt.Message = MailMsg

            ' Definizione del report
            rpt.TableWidth = "1200px"

            ' Definizione delle colonne
            rpt.TableColumnAdd(New GoMailReportColumn("JDep", "Cod", "5%"))
            rpt.TableColumnAdd(New GoMailReportColumn("DesDep", "Deposito", "10%"))
            rpt.TableColumnAdd(New GoMailReportColumn("Ca", "Cod.articolo", "10%"))
            rpt.TableColumnAdd(New GoMailReportColumn("DesArt", "Descrizione", "25%"))
            rpt.TableColumnAdd(New GoMailReportColumn("Um", "UM", "5%"))
            rpt.TableColumnAdd(New GoMailReportColumn("YLotto", "YLotto", "5%"))
            rpt.TableColumnAdd(New GoMailReportColumn("DScadenza", "DScadenza", "5%", GoMailReportColumn.eVarType.VarDate))
            rpt.TableColumnAdd(New GoMailReportColumn("DDoc", "Data", "10%", GoMailReportColumn.eVarType.VarDate))
            rpt.TableColumnAdd(New GoMailReportColumn("QtEsi", "Esistenza", "10%", GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True, "", "Ordinato"))
            rpt.TableColumnAdd(New GoMailReportColumn("Note", "Note", "15%"))

            ' Query di report
            rpt.Query = "sp_MailProc_CheckEsiNegGiorno"

            ' Genera html
            rpt.ReportHtmlExecuteQuery()

            ' Invio se ci sono record da segnalare
            If rpt.QueryHtmlRowsCount <> 0 Then
                ' Nothing is sent when the query returns no rows.
                MailSend(Azienda, "", "", MailTo, "", "", MailTitle, rpt.HtmlText, "", "", 0)
            End If

            ' Messaggio di notifica
            If m_Debug = True Then
                EventLog.WriteEntry("MailEsistenzeNegativeGiornaliere (" & Azienda.NomeDb & ") - OK")
            End If
        Catch ex As Exception
            ' Segnalazione errore
            EventLog.WriteEntry("MailEsistenzeNegativeGiornaliere (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

#End Region

#Region " Sotto scorta "

    ''' <summary>
    ''' Unlike the other jobs, this one keeps the non-zero value from CheckExecService. It passes
    ''' that value to sp_MailService_KeyExt and uses the ServiceRiga read back from that row as the
    ''' report query's argument.
    ''' </summary>
    Private Sub MailSottoScorta(ByRef Azienda As GoAzienda)
        Try
            If m_Debug = True Then
                EventLog.WriteEntry("MailSottoScorta (" & Azienda.NomeDb & ") - Start")
            End If

            Dim ServiceId As Short
            Dim ServiceRiga As Short
            Dim DDoc As Integer

            '********************************************************
            ' Parametri di ingresso
            '********************************************************
            ServiceId = 29

            ' Controllo esecuzione servizio
            ServiceRiga = CheckExecService(Azienda, ServiceId)
            If ServiceRiga = 0 Then
                Exit Sub
            End If
            DDoc = DateToGoData(Now)

            Dim MailRiga As Short = 0
            Dim MailTo As String = ""
            Dim MailObj As String = ""
            Dim MailMsg As String = ""

            '********************************************************
            ' Recupera la mail
            '********************************************************
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                ' The extended key procedure takes both ServiceId and Riga, so the mail settings
                ' are picked for that specific row.
                Using cmd As New SqlCommand("sp_MailService_KeyExt", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout

                    With cmd
                        ' Set Input Parametro
                        .Parameters.Add("ServiceId", SqlDbType.SmallInt)
                        .Parameters("ServiceId").Direction = ParameterDirection.Input
                        .Parameters("ServiceId").Value = ServiceId

                        ' Set Input Parametro
                        .Parameters.Add("Riga", SqlDbType.SmallInt)
                        .Parameters("Riga").Direction = ParameterDirection.Input
                        .Parameters("Riga").Value = ServiceRiga
                    End With

                    ' Esegue il recordset
                    Dim Reader As SqlDataReader = cmd.ExecuteReader

                    ' Emetto i dati
                    If Reader.Read Then
                        ' A null ServiceRiga would make CShort throw and end in the Catch. If no
                        ' row is returned, MailRiga stays 0, but MailTo stays empty too, so the
                        ' job exits before using it.
                        MailRiga = CShort(Reader("ServiceRiga"))
                        MailTo = Reader("MailTo").ToString.Trim
                        MailObj = Reader("MailObj").ToString.Trim
                        MailMsg = Reader("MailMsg").ToString.Trim
                    End If

                    ' Close reader
                    Reader.Close()
                End Using
            End Using
            ' No recipient means no report and no mail.
            If MailTo = "" Then
                Exit Sub
            End If

            ' Prepara il report
            Dim rpt As New GoMailReport.GoMailReport

            ' Imposta il titolo e il messaggio
            MailObj = MailObj.Replace("[DATA]", rpt.GoDataToText(DDoc))
            MailMsg = MailMsg.Replace("[DATA]", rpt.GoDataToText(DDoc))

            ' Set report parametri
            rpt.ConnectionString = m_ConnectionString
            rpt.DataBaseName = Azienda.NomeDb

            ' Parametri del report
            rpt.Title = MailObj
            rpt.Message = MailMsg

            ' Definizione del report
            rpt.TableWidth = "1200px"

            ' Definizione delle colonne
            rpt.TableColumnAdd(New GoMailReportColumn("JDep", "Cod", "3%"))
            rpt.TableColumnAdd(New GoMailReportColumn("DesDep", "Deposito", "10%"))
            rpt.TableColumnAdd(New GoMailReportColumn("Ca", "Cod.articolo", "15%"))
            rpt.TableColumnAdd(New GoMailReportColumn("DesArt", "Descrizione", "30%"))
            rpt.TableColumnAdd(New GoMailReportColumn("Um", "UM", "2%"))
            rpt.TableColumnAdd(New GoMailReportColumn("ScortaMin", "Scorta minima", "8%", GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True))
            rpt.TableColumnAdd(New GoMailReportColumn("ScortaSic", "Scorta sicurezza", "8%", GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True))
            rpt.TableColumnAdd(New GoMailReportColumn("ScortaMax", "Scorta massima", "8%", GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True))
            rpt.TableColumnAdd(New GoMailReportColumn("QtEsi", "Esistenza", "8%", GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True))
            rpt.TableColumnAdd(New GoMailReportColumn("QtDisp", "Disponibilità", "8%", GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True))

            ' Query di report
            rpt.Query = "sp_MailProc_SottoScorta " & MailRiga.ToString

            ' Genera html
            rpt.ReportHtmlExecuteQuery()

            ' Invio se ci sono record da segnalare
            If rpt.QueryHtmlRowsCount <> 0 Then
                ' Mail is sent only when the report has at least one row.
                MailSend(Azienda, "", "", MailTo, "", "", MailObj, rpt.HtmlText, "", "", 0)
            End If

            ' Messaggio di notifica
            If m_Debug = True Then
                EventLog.WriteEntry("MailSottoScorta (" & Azienda.NomeDb & ") - OK")
            End If
        Catch ex As Exception
            ' Segnalazione errore
            EventLog.WriteEntry("MailSottoScorta (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

#End Region

#Region " Fatturazione elettronica "

    ''' <summary>
    ''' Uses the same gate, mail settings and report pattern with service id 30. It also reads
    ''' MailSmtpUser and passes it to MailSend, where the other jobs pass an empty string.
    ''' </summary>
    Private Sub MailControlloFatturazioneElettronica(ByRef Azienda As GoAzienda)
        Try
            If m_Debug = True Then
                EventLog.WriteEntry("MailControlloFatturazioneElettronica (" & Azienda.NomeDb & ") - Start")
            End If

            Dim ServiceId As Short
            Dim DDoc As Integer

            '********************************************************
            ' Parametri di ingresso
            '********************************************************
            ServiceId = 30

            ' Controllo esecuzione servizio
            If CheckExecService(Azienda, ServiceId) = 0 Then
                ' A zero from CheckExecService stops the job before any query runs.
                Exit Sub
            End If
            DDoc = DateToGoData(Now)

            Dim MailSmtp As String = ""
            Dim MailTo As String = ""
            Dim MailTitle As String = ""
            Dim MailMsg As String = ""

            '********************************************************
            ' Recupera la mail
            '********************************************************
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                Using cmd As New SqlCommand("sp_MailService_Key", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Azienda.CommandTimeout

                    With cmd
                        ' Set Input Parametro
                        .Parameters.Add("ServiceId", SqlDbType.SmallInt)
                        .Parameters("ServiceId").Direction = ParameterDirection.Input
                        .Parameters("ServiceId").Value = ServiceId
                    End With

                    ' Esegue il recordset
                    Dim Reader As SqlDataReader = cmd.ExecuteReader

                    ' Emetto i dati
                    If Reader.Read Then
                        ' As with the other columns, a null MailSmtpUser becomes an empty string
                        ' after ToString and Trim.
                        MailSmtp = Reader("MailSmtpUser").ToString.Trim
                        MailTo = Reader("MailTo").ToString.Trim
                        MailTitle = Reader("MailObj").ToString.Trim
                        MailMsg = Reader("MailMsg").ToString.Trim
                    End If

                    ' Close reader
                    Reader.Close()
                End Using
            End Using
            ' An empty recipient, whether from no row or a blank column, ends the job here.
            If MailTo = "" Then
                Exit Sub
            End If

            '********************************************************
            ' Prepara il report
            '********************************************************
            Dim rpt As New GoMailReport.GoMailReport

            ' Imposta il titolo e il messaggio
            MailTitle = MailTitle.Replace("[DATA]", rpt.GoDataToText(DDoc))
            MailMsg = MailMsg.Replace("[DATA]", rpt.GoDataToText(DDoc))

            ' Set report parametri
            rpt.ConnectionString = m_ConnectionString
            rpt.DataBaseName = Azienda.NomeDb

            ' Parametri del report
            rpt.Title = MailTitle
            rpt.Message = MailMsg

            ' Definizione del report
            rpt.TableWidth = "1200px"
            ' A red title row with white text, in place of the report's defaults.
            rpt.TableTitleBackColor = "#ff3333"
            rpt.TableTitleForeColor = "#ffffff"

            ' Definizione delle colonne
            rpt.TableColumnAdd(New GoMailReportColumn("DesOggetto", "Oggetto", "20%"))
            rpt.TableColumnAdd(New GoMailReportColumn("DesErrore", "Errore", "80%"))

            ' Query di report
            rpt.Query = "sp_FattureTx_Check"

            ' Genera html
            rpt.ReportHtmlExecuteQuery()

            ' Invio se ci sono record da segnalare
            If rpt.QueryHtmlRowsCount <> 0 Then
                ' MailSmtp is the second argument here, and the mail goes out only when the check
                ' returned at least one row.
                MailSend(Azienda, MailSmtp, "", MailTo, "", "", MailTitle, rpt.HtmlText, "", "", 0)
            End If

            ' Messaggio di notifica
            If m_Debug = True Then
                EventLog.WriteEntry("MailControlloFatturazioneElettronica (" & Azienda.NomeDb & ") - OK")
            End If
        Catch ex As Exception
            ' Segnalazione errore
            EventLog.WriteEntry("MailControlloFatturazioneElettronica (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

#End Region

End Class
