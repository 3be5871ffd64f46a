' Builds HTML reminder mails for one company database and sends them through MailSend. It covers
' three cases: DocTes documents whose DScadenza passed within a per-sequence day window,
' LettereIntenti rows whose DComunica is near, and ListiniOfferte rows whose DScadenza is near.
' Each routine reads its recipients, subject, message template and day count from SequenzeMail,
' MailService or sp_MailService_Key. It replaces placeholders such as [DATA] and lets a
' GoMailReport instance render the HTML body. Dates are integer GoData values, converted in T-SQL
' with dbo.GoDataToDate and dbo.DateToGoData so DATEADD can shift them by days. Each routine
' catches its own exceptions and only writes them to the event log, so none reaches the caller.
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Web.Services.Protocols
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

    '------------------------------------------------------------------------------
    '------------------------------------------------------------------------------
    Private Sub MailSequenzeDocumentiInScadenza(ByRef Azienda As GoAzienda)
        ' Any exception, from SQL, report rendering or MailSend, lands in the Catch below. It
        ' stops the remaining SequenzeMail rows for this company, but only the log entry records
        ' it.
        Try
            If (m_Debug) Then EventLog.WriteEntry("MailSequenzeDocumentiInScadenza (" + Azienda.NomeDb + ") - Start")

            ' Today as a GoData integer, the same encoding as the DScadenza columns, so it can be
            ' compared with them directly in the SQL text.
            Dim GoData As Integer = DateToGoData(Now)

            ' One report object serves every mail this method sends. Its connection and column
            ' layout are set once, and only Title, Message and Query change per mail. That is why
            ' every query below must return the YDoc and RagSoc columns.
            Dim Report As New GoMailReport.GoMailReport()
            Report.ConnectionString = Me.m_ConnectionString
            Report.DataBaseName = Azienda.NomeDb

            Report.TableWidth = "600px"
            Report.TableColumnAdd(New GoMailReport.GoMailReportColumn("YDoc", "N.documento", "30%"))
            Report.TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Ragione sociale", "70%"))

            ' This connection stays busy with XDataReader for the whole loop. Each per-agent or
            ' per-compiler lookup below therefore opens its own connection instead of reusing this
            ' one.
            Using XConnection As New SqlConnection(Azienda.ConnectionStringAzienda)
                XConnection.Open()

                Dim Q As String = ""
                Q += "SELECT    TpSeq," + vbCrLf
                Q += "          JSeq," + vbCrLf
                Q += "          ObjDScadenza," + vbCrLf
                Q += "          MsgDScadenza," + vbCrLf
                Q += "          GgDScadenza," + vbCrLf
                Q += "          MailFrom," + vbCrLf
                Q += "          TpMailTo1," + vbCrLf
                Q += "          TpMailTo2," + vbCrLf
                Q += "          TpMailTo3," + vbCrLf
                Q += "          MailTo1," + vbCrLf
                Q += "          MailTo2," + vbCrLf
                Q += "          MailTo3" + vbCrLf
                Q += "FROM      SequenzeMail" + vbCrLf
                ' Only sequences with due-date notification enabled and at least one recipient
                ' slot not set to 'N' are read. A row whose slots hold only other codes still
                ' passes, but it then matches none of the M, A or C branches and sends nothing.
                Q += "WHERE     NotDScadenza = 1" + vbCrLf
                Q += "AND (     TpMailTo1 <> 'N'" + vbCrLf
                Q += "OR        TpMailTo2 <> 'N'" + vbCrLf
                Q += "OR        TpMailTo3 <> 'N')"

                Using XCommand As New SqlCommand(Q, XConnection)
                    XCommand.CommandType = CommandType.Text
                    XCommand.CommandTimeout = Azienda.CommandTimeout

                    ' Each row is one document sequence (TpSeq plus JSeq) with its own subject,
                    ' template, sender, grace days and three recipient slots. The three branches
                    ' below are tested independently, so one row can produce mails of all three
                    ' kinds.
                    Dim XDataReader As SqlDataReader = XCommand.ExecuteReader()
                    While XDataReader.Read
                        Dim MailFrom As String = XDataReader("MailFrom").ToString().Trim()
                        Dim MailMsg As String = XDataReader("MsgDScadenza").ToString().Trim()
                        ' [DATA] becomes today's date as text. Any other placeholder in
                        ' MsgDScadenza is left as written.
                        MailMsg = MailMsg.Replace("[DATA]", Report.GoDataToText(GoData))

                        Dim SQLWhere As String = ""
                        ' Single quotes are doubled so the sequence codes stay inside the T-SQL
                        ' string literals. SQLWhere is shared unchanged by the list query and by
                        ' the agent and compiler lookups, so they all select the same documents.
                        SQLWhere += "WHERE  DocTes.TpDoc     =  '" + XDataReader("TpSeq").ToString().Replace("'", "''") + "'" + vbCrLf
                        SQLWhere += "AND    DocTes.JSeqDoc   =  '" + XDataReader("JSeq").ToString().Replace("'", "''") + "'" + vbCrLf
                        SQLWhere += "AND    DocTes.DScadenza <> 0" & vbCrLf
                        ' A document qualifies from its due date through GgDScadenza days after
                        ' it. For example, with GgDScadenza = 5 and a due date of the 10th, the
                        ' mail goes out on each run from the 10th to the 15th inclusive. With
                        ' GgDScadenza = 0 it qualifies only on the due date itself.
                        SQLWhere += "AND    " & GoData.ToString() & " BETWEEN DocTes.DScadenza AND dbo.DateToGoData(DATEADD(d," & XDataReader("GgDScadenza").ToString() & ",dbo.GoDataToDate(DocTes.DScadenza)))"

                        '-------------------------------------------------------------------------------------------
                        If (XDataReader("TpMailTo1").ToString().Trim() = "M" And XDataReader("MailTo1").ToString().Trim() <> "") Or
                           (XDataReader("TpMailTo2").ToString().Trim() = "M" And XDataReader("MailTo2").ToString().Trim() <> "") Or
                           (XDataReader("TpMailTo3").ToString().Trim() = "M" And XDataReader("MailTo3").ToString().Trim() <> "") Then
                            ' Runs when at least one slot is 'M' with a non-blank address. Every
                            ' such address is collected into a single mail. For example, slots 1
                            ' and 3 set to 'M' and slot 2 set to 'N' give MailTo1;MailTo3 as the
                            ' recipient string.
                            Dim MailTo As String = ""
                            If XDataReader("TpMailTo1").ToString().Trim() = "M" And XDataReader("MailTo1").ToString().Trim() <> "" Then
                                ' The separator is added only when something was already
                                ' collected, so the string never starts or ends with a semicolon.
                                MailTo += IIf(MailTo <> "", ";", "") + XDataReader("MailTo1").ToString().Trim()
                            End If
                            If XDataReader("TpMailTo2").ToString().Trim() = "M" And XDataReader("MailTo2").ToString().Trim() <> "" Then
                                MailTo += IIf(MailTo <> "", ";", "") + XDataReader("MailTo2").ToString().Trim()
                            End If
                            If XDataReader("TpMailTo3").ToString().Trim() = "M" And XDataReader("MailTo3").ToString().Trim() <> "" Then
                                MailTo += IIf(MailTo <> "", ";", "") + XDataReader("MailTo3").ToString().Trim()
                            End If

                            Q = ""
                            ' Each document is labelled as year/sequence/number, built in SQL so
                            ' the report can show it as a single YDoc column.
                            Q += "SELECT CONVERT(varchar(4), DocTes.Anno)+'/'+DocTes.JSeqDoc+'/'+CONVERT(varchar(9), DocTes.YDoc) AS YDoc," & vbCrLf
                            Q += "       CliFor.RagSoc" & vbCrLf
                            Q += "FROM   DocTes      WITH (NOLOCK)" & vbCrLf
                            Q += "INNER  JOIN CliFor WITH (NOLOCK)" & vbCrLf
                            Q += "ON     CliFor.TpConto = DocTes.TpConto" & vbCrLf
                            Q += "AND    CliFor.JConto  = DocTes.JConto" & vbCrLf
                            Q += SQLWhere & vbCrLf
                            ' GROUP BY collapses duplicate document-customer rows, so each
                            ' document appears once in the list.
                            Q += "GROUP BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc, CliFor.RagSoc" & vbCrLf
                            Q += "ORDER BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc"

                            ' The table is rendered from Q with Title and Message as its heading
                            ' and text. The mail subject is taken separately from ObjDScadenza.
                            Report.Title = XDataReader("ObjDScadenza")
                            Report.Message = MailMsg
                            Report.Query = Q
                            Report.ReportHtmlExecuteQuery()
                            ' If no document is in the window, no mail is sent, even though the
                            ' recipients are configured.
                            If Report.QueryHtmlRowsCount <> 0 Then
                                MailSend(Azienda, "", MailFrom, MailTo, "", "", XDataReader("ObjDScadenza"), Report.HtmlText, "", "", 0)
                            End If
                        End If
                        '-------------------------------------------------------------------------------------------
                        If (XDataReader("TpMailTo1").ToString().Trim() = "A") Or
                           (XDataReader("TpMailTo2").ToString().Trim() = "A") Or
                           (XDataReader("TpMailTo3").ToString().Trim() = "A") Then

                            ' Agent mode finds every distinct agent with documents in the window.
                            ' Each agent then gets a list limited to their own documents, sent to
                            ' the EMail on their CliFor row.
                            Using XConnectionAgente As New SqlConnection(Azienda.ConnectionStringAzienda)
                                XConnectionAgente.Open()

                                Q = ""
                                Q += "SELECT DocTes.JAgente," + vbCrLf
                                Q += "       CliFor.EMail" + vbCrLf
                                Q += "FROM   DocTes      WITH (NOLOCK)" + vbCrLf
                                Q += "INNER  JOIN CliFor WITH (NOLOCK)" + vbCrLf
                                ' Agents are read from CliFor rows with TpConto 'F' whose JConto
                                ' equals DocTes.JAgente. A document whose agent has no such row is
                                ' dropped by the inner join.
                                Q += "ON     CliFor.TpConto = 'F'" + vbCrLf
                                Q += "AND    CliFor.JConto  = DocTes.JAgente" + vbCrLf
                                Q += SQLWhere + vbCrLf
                                ' JAgente 0 marks a document without an agent, and those documents
                                ' are left out of agent mails.
                                Q += "AND    DocTes.JAgente <> 0" + vbCrLf
                                Q += "GROUP BY DocTes.JAgente, CliFor.EMail"

                                Using XCommandAgente As New SqlCommand(Q, XConnectionAgente)
                                    XCommandAgente.CommandType = CommandType.Text
                                    XCommandAgente.CommandTimeout = Azienda.CommandTimeout

                                    ' The agent reader stays open while
                                    ' Report.ReportHtmlExecuteQuery runs for each agent. This
                                    ' works because Report queries through its own
                                    ' ConnectionString rather than XConnectionAgente.
                                    Dim XDataReaderAgente As SqlDataReader = XCommandAgente.ExecuteReader()
                                    While XDataReaderAgente.Read
                                        Q = ""
                                        Q += "SELECT CONVERT(varchar(4), DocTes.Anno)+'/'+DocTes.JSeqDoc+'/'+CONVERT(varchar(9), DocTes.YDoc) AS YDoc," & vbCrLf
                                        Q += "       CliFor.RagSoc" & vbCrLf
                                        Q += "FROM   DocTes      WITH (NOLOCK)" & vbCrLf
                                        Q += "INNER  JOIN CliFor WITH (NOLOCK)" & vbCrLf
                                        Q += "ON     CliFor.TpConto = DocTes.TpConto" & vbCrLf
                                        Q += "AND    CliFor.JConto  = DocTes.JConto" & vbCrLf
                                        Q += SQLWhere & vbCrLf
                                        ' JAgente is concatenated without quotes because the
                                        ' column is compared numerically, as the earlier <> 0 test
                                        ' implies.
                                        Q += "AND    DocTes.JAgente = " & XDataReaderAgente("JAgente").ToString() & vbCrLf
                                        Q += "GROUP BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc, CliFor.RagSoc" & vbCrLf
                                        Q += "ORDER BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc"

                                        ' The agent's address goes only into the report heading.
                                        ' The mail subject stays the plain ObjDScadenza text.
                                        Report.Title = XDataReader("ObjDScadenza") + " - AGENTE - " + XDataReaderAgente("EMail")
                                        Report.Message = MailMsg
                                        Report.Query = Q
                                        Report.ReportHtmlExecuteQuery()
                                        If Report.QueryHtmlRowsCount <> 0 Then
                                            MailSend(Azienda, "", MailFrom, XDataReaderAgente("EMail"), "", "", XDataReader("ObjDScadenza"), Report.HtmlText, "", "", 0)
                                        End If
                                    End While
                                End Using
                                XConnectionAgente.Close()
                            End Using
                        End If
                        '-------------------------------------------------------------------------------------------
                        If (XDataReader("TpMailTo1").ToString().Trim() = "C") Or
                           (XDataReader("TpMailTo2").ToString().Trim() = "C") Or
                           (XDataReader("TpMailTo3").ToString().Trim() = "C") Then

                            ' Compiler mode works like agent mode, but it groups by
                            ' DocTes.JCompilatore and takes addresses from Dipendenti.
                            Using XConnectionCompilatore As New SqlConnection(Azienda.ConnectionStringAzienda)
                                XConnectionCompilatore.Open()

                                Q = ""
                                Q += "SELECT DocTes.JCompilatore," + vbCrLf
                                Q += "       Dipendenti.EMail" + vbCrLf
                                Q += "FROM   DocTes          WITH (NOLOCK)" + vbCrLf
                                Q += "INNER  JOIN Dipendenti WITH (NOLOCK)" + vbCrLf
                                ' JCompilatore is matched to Dipendenti.JTab. The inner join drops
                                ' documents whose compiler has no Dipendenti row.
                                Q += "ON     Dipendenti.JTab = DocTes.JCompilatore" + vbCrLf
                                Q += SQLWhere + vbCrLf
                                ' A blank JCompilatore marks a document with no compiler, and
                                ' those documents are excluded.
                                Q += "AND    DocTes.JCompilatore <> ''" + vbCrLf
                                Q += "GROUP BY DocTes.JCompilatore, Dipendenti.EMail"

                                Using XCommandCompilatore As New SqlCommand(Q, XConnectionCompilatore)
                                    XCommandCompilatore.CommandType = CommandType.Text
                                    XCommandCompilatore.CommandTimeout = Azienda.CommandTimeout

                                    Dim XDataReaderCompilatore As SqlDataReader = XCommandCompilatore.ExecuteReader()
                                    While XDataReaderCompilatore.Read
                                        Q = ""
                                        Q += "SELECT CONVERT(varchar(4), DocTes.Anno)+'/'+DocTes.JSeqDoc+'/'+CONVERT(varchar(9), DocTes.YDoc) AS YDoc," & vbCrLf
                                        Q += "       CliFor.RagSoc" & vbCrLf
                                        Q += "FROM   DocTes      WITH (NOLOCK)" & vbCrLf
                                        Q += "INNER  JOIN CliFor WITH (NOLOCK)" & vbCrLf
                                        Q += "ON     CliFor.TpConto = DocTes.TpConto" & vbCrLf
                                        Q += "AND    CliFor.JConto  = DocTes.JConto" & vbCrLf
                                        Q += SQLWhere & vbCrLf
                                        ' JCompilatore is a string column, so it is quoted and has
                                        ' its single quotes doubled, unlike the numeric JAgente
                                        ' above.
                                        Q += "AND    DocTes.JCompilatore = '" & XDataReaderCompilatore("JCompilatore").ToString().Replace("'", "''") & "'" & vbCrLf
                                        Q += "GROUP BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc, CliFor.RagSoc" & vbCrLf
                                        Q += "ORDER BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc, CliFor.RagSoc"

                                        Report.Title = XDataReader("ObjDScadenza") + " - COMPILATORE - " + XDataReaderCompilatore("EMail")
                                        Report.Message = MailMsg
                                        Report.Query = Q
                                        Report.ReportHtmlExecuteQuery()
                                        If Report.QueryHtmlRowsCount <> 0 Then
                                            MailSend(Azienda, "", MailFrom, XDataReaderCompilatore("EMail"), "", "", XDataReader("ObjDScadenza"), Report.HtmlText, "", "", 0)
                                        End If

                                    End While
                                End Using
                                XConnectionCompilatore.Close()
                            End Using
                        End If

                    End While
                    ' The reader is closed before the Using disposes the command, once every
                    ' sequence row has been handled.
                    XDataReader.Close()
                End Using
                If (m_Debug) Then EventLog.WriteEntry("MailSequenzeDocumentiInScadenza (" + Azienda.NomeDb + ") - OK")
            End Using

        Catch ex As Exception
            ' The error is logged with the company database name, and execution returns to the
            ' caller normally.
            EventLog.WriteEntry("MailSequenzeDocumentiInScadenza (" + Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try
    End Sub
    '------------------------------------------------------------------------------
    Private Sub MailLettereIntento(ByRef Azienda As GoAzienda)
        Try
            If (m_Debug) Then EventLog.WriteEntry("MailLettereIntento (" + Azienda.NomeDb + ") - Start")

            ' Selects the MailService row whose ServiceId holds the recipient, subject, template
            ' and day window for this routine.
            Dim IdServizio As Short = 4
            Dim GoData As Integer = DateToGoData(Now)

            ' This report has no connection or columns set, because here it only wraps a title and
            ' message into HTML and runs no query.
            Dim Report As New GoMailReport.GoMailReport()

            Using XConnection As New SqlConnection(Azienda.ConnectionStringAzienda)
                XConnection.Open()

                Dim Q As String = ""
                Q = ""
                Q += "SELECT    MailService.MailTo," & vbCrLf
                Q += "          MailService.MailObj," & vbCrLf
                Q += "          MailService.MailMsg," & vbCrLf
                Q += "          LettereIntenti.NLettera," & vbCrLf
                Q += "          LettereIntenti.DLettera," & vbCrLf
                Q += "          LettereIntenti.DValidita," & vbCrLf
                Q += "          LettereIntenti.DScadenza," & vbCrLf
                Q += "          LettereIntenti.DRicevuta," & vbCrLf
                Q += "          LettereIntenti.DComunica," & vbCrLf
                Q += "          CliFor.RagSoc," & vbCrLf
                Q += "          CliFor.RagSup," & vbCrLf
                Q += "          CliFor.Indirizzo," & vbCrLf
                Q += "          CliFor.Cap," & vbCrLf
                Q += "          CliFor.Citta," & vbCrLf
                Q += "          CliFor.Provincia" & vbCrLf
                Q += "FROM      LettereIntenti" & vbCrLf
                Q += "INNER     JOIN MailService" & vbCrLf
                ' The join condition mentions only ServiceId, so each qualifying LettereIntenti
                ' row is paired with every MailService row for this id. Each pair produces its own
                ' mail.
                Q += "ON        MailService.ServiceId = " & IdServizio.ToString() & vbCrLf
                Q += "INNER     JOIN CliFor" & vbCrLf
                ' Only CliFor rows with TpConto 'C' are joined. A LettereIntenti row without a
                ' matching CliFor row is not mailed.
                Q += "ON        CliFor.TpConto = 'C'" & vbCrLf
                Q += "AND       CliFor.JConto = LettereIntenti.JConto" & vbCrLf
                Q += "WHERE     MailService.MailTo       <> ''" & vbCrLf
                Q += "AND       LettereIntenti.DComunica <> 0" & vbCrLf
                ' A row qualifies from MailGg days before DComunica up to DComunica itself. For
                ' example, with MailGg = 7 and DComunica on the 20th, mails go out on each run
                ' from the 13th to the 20th inclusive. This window runs before the date, while the
                ' sequence window runs after it.
                Q += "AND       " & GoData.ToString() & " BETWEEN dbo.DateToGoData(DateAdd(d, -MailService.MailGg, dbo.GoDataToDate(LettereIntenti.DComunica))) AND LettereIntenti.DComunica"

                Using XCommand As New SqlCommand(Q, XConnection)
                    XCommand.CommandType = CommandType.Text
                    XCommand.CommandTimeout = Azienda.CommandTimeout

                    Dim XDataReader As SqlDataReader = XCommand.ExecuteReader()
                    While XDataReader.Read
                        ' The template is stored as plain text, so line breaks become <br> for the
                        ' HTML body.
                        Dim MailMsg As String = XDataReader("MailMsg")
                        MailMsg = MailMsg.Replace(vbCrLf, "<br>")
                        MailMsg = MailMsg.Replace("[DATA]", Report.GoDataToText(GoData))
                        ' Each placeholder is filled from the current row. The date fields pass
                        ' through GoDataToText so they read as dates rather than GoData integers.
                        MailMsg = MailMsg.Replace("[NLETTERA]", XDataReader("NLettera"))
                        MailMsg = MailMsg.Replace("[DLETTERA]", Report.GoDataToText(XDataReader("DLettera")))
                        MailMsg = MailMsg.Replace("[DVALIDITA]", Report.GoDataToText(XDataReader("DValidita")))
                        MailMsg = MailMsg.Replace("[DSCADENZA]", Report.GoDataToText(XDataReader("DScadenza")))
                        MailMsg = MailMsg.Replace("[DRICEVUTA]", Report.GoDataToText(XDataReader("DRicevuta")))
                        MailMsg = MailMsg.Replace("[DCOMUNICA]", Report.GoDataToText(XDataReader("DComunica")))
                        MailMsg = MailMsg.Replace("[RAGSOC]", XDataReader("RagSoc"))
                        MailMsg = MailMsg.Replace("[RAGSUP]", XDataReader("RagSup"))
                        MailMsg = MailMsg.Replace("[INDIRIZZO]", XDataReader("Indirizzo"))
                        MailMsg = MailMsg.Replace("[CAP]", XDataReader("Cap"))
                        MailMsg = MailMsg.Replace("[CITTA]", XDataReader("Citta"))
                        MailMsg = MailMsg.Replace("[PROVINCIA]", XDataReader("Provincia"))

                        ' With no query, the body contains only the heading and the filled-in
                        ' message.
                        Report.Title = XDataReader("MailObj")
                        Report.Message = MailMsg
                        With Report
                            ' Start and End are called back to back. They produce HtmlText for
                            ' this row and replace whatever the previous row left.
                            .ReportHtmlStart()
                            .ReportHtmlEnd()
                        End With
                        ' One mail per qualifying row, sent to MailService.MailTo. That field's
                        ' non-blank value is guaranteed by the WHERE clause.
                        MailSend(Azienda, "", "", XDataReader("MailTo"), "", "", XDataReader("MailObj"), Report.HtmlText, "", "", 0)
                    End While
                    XDataReader.Close()
                End Using
                If (m_Debug) Then EventLog.WriteEntry("MailLettereIntento (" + Azienda.NomeDb + ") - OK")
            End Using

        Catch ex As Exception
            ' The error is logged and swallowed, so rows after the failing one are skipped for
            ' this run.
            EventLog.WriteEntry("MailLettereIntento (" + Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try
    End Sub
    '------------------------------------------------------------------------------
    Private Sub MailListiniOffertaInScadenza(ByRef Azienda As GoAzienda)
        Try
            If (m_Debug) Then EventLog.WriteEntry("MailListiniOffertaInScadenza (" + Azienda.NomeDb + ") - Start")

            ' Selects the sp_MailService_Key configuration row with this ServiceId.
            Dim IdServizio As Short = 10
            Dim GoData As Integer = DateToGoData(Now)

            Dim MailTo As String = ""
            Dim MailObj As String = ""
            Dim MailMsg As String = ""
            Dim MailGg As Short = 0

            Using XConnection As New SqlConnection(Azienda.ConnectionStringAzienda)
                XConnection.Open()

                ' Reads the configuration through the stored procedure instead of inline SQL. Only
                ' the first row returned is used.
                Using XCommand As New SqlCommand("sp_MailService_Key", XConnection)
                    XCommand.CommandType = CommandType.StoredProcedure
                    XCommand.CommandTimeout = Azienda.CommandTimeout

                    With XCommand
                        .Parameters.Add("ServiceId", SqlDbType.SmallInt)
                        .Parameters("ServiceId").Direction = ParameterDirection.Input
                        .Parameters("ServiceId").Value = IdServizio
                    End With

                    Dim XDataReader As SqlDataReader = XCommand.ExecuteReader()
                    ' If the procedure returns no row, the defaults stay in place: MailTo stays
                    ' empty and MailGg stays 0.
                    If XDataReader.Read Then
                        MailTo = XDataReader("MailTo").ToString().Trim()
                        MailObj = XDataReader("MailObj").ToString().Trim()
                        MailMsg = XDataReader("MailMsg").ToString().Trim()
                        ' MailGg sets how many days before expiry an offer starts being listed.
                        MailGg = XDataReader("MailGg")
                    End If
                    XDataReader.Close()
                End Using
            End Using
            ' Without a recipient the method leaves before building the report or querying
            ' ListiniOfferte. In that case the debug OK entry is not written.
            If (MailTo = "") Then Exit Sub

            ' A fresh report is built for the single mail this method can send, with its own
            ' connection settings.
            Dim Report As New GoMailReport.GoMailReport()
            Report.ConnectionString = Me.m_ConnectionString
            Report.DataBaseName = Azienda.NomeDb

            Report.TableWidth = "900px"
            Report.TableColumnAdd(New GoMailReport.GoMailReportColumn("Ca", "Cod.articolo", "30%"))
            Report.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesArt", "Descrizione", "50%"))
            ' VarDate tells the report to format the GoData value in DScadenza as a date.
            Report.TableColumnAdd(New GoMailReport.GoMailReportColumn("DScadenza", "Data scadenza", "20%", GoMailReport.GoMailReportColumn.eVarType.VarDate))

            Dim Q As String = ""
            Q += "SELECT    Articoli.Ca," + vbCrLf
            Q += "          Articoli.DesArt," + vbCrLf
            Q += "          ListiniOfferte.DScadenza" + vbCrLf
            Q += "FROM      ListiniOfferte WITH (NOLOCK)" + vbCrLf
            Q += "INNER     JOIN Articoli  WITH (NOLOCK)" + vbCrLf
            Q += "ON        Articoli.CaId = ListiniOfferte.CaId" & vbCrLf
            Q += "WHERE     ListiniOfferte.DScadenza <> 0" + vbCrLf
            ' An offer is listed from MailGg days before its DScadenza through DScadenza. For
            ' example, with MailGg = 10 and an expiry on the 30th, it appears in every run from
            ' the 20th to the 30th. A DScadenza of 0 means no expiry and is excluded.
            Q += "AND       " & GoData.ToString() & " BETWEEN dbo.DateToGoData(DateAdd(d, -" & MailGg.ToString() & ", dbo.GoDataToDate(ListiniOfferte.DScadenza))) AND ListiniOfferte.DScadenza" + vbCrLf
            Q += "ORDER BY Articoli.Ca"

            ' [DATA] is replaced after the configuration has been read, and it is the only
            ' placeholder handled in this template.
            MailMsg = MailMsg.Replace("[DATA]", Report.GoDataToText(GoData))

            Report.Title = MailObj
            Report.Message = MailMsg
            Report.Query = Q
            Report.ReportHtmlExecuteQuery()
            ' All expiring offers go into a single mail to the configured recipient. Nothing is
            ' sent when the list is empty.
            If (Report.QueryHtmlRowsCount <> 0) Then
                MailSend(Azienda, "", "", MailTo, "", "", MailObj, Report.HtmlText, "", "", 0)
            End If
            If (m_Debug) Then EventLog.WriteEntry("MailListiniOffertaInScadenza (" + Azienda.NomeDb + ") - OK")

        Catch ex As Exception
            ' The error is logged with the company database name, and execution returns to the
            ' caller normally.
            EventLog.WriteEntry("MailListiniOffertaInScadenza (" + Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try
    End Sub
    '------------------------------------------------------------------------------
End Class
