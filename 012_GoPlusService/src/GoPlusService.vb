' Sends delivery-reminder e-mails for every document sequence in a company database that has
' delivery notices enabled. For each such sequence, it lists the documents that have an open row
' whose delivery date window contains today. That list goes as an HTML table to the sequence's
' fixed addresses, to each agent's address and to each compiler's address. One GoMailReport object
' is built once and reused for every send, with its title, message and query reset before each
' run. Any exception ends the whole pass and is written to the service event log.
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports GoPlusService.GoPlusServiceModule

Partial Public Class GoPlusService
    Inherits ServiceBase

    ''' <summary>
    ''' Handed to the report object so that it can reach the server; this method does not set it.
    ''' </summary>
    Private m_ConnectionString As String
    ''' <summary>
    ''' When True, the start and OK event-log entries are written; errors are logged regardless.
    ''' </summary>
    Private m_Debug As Boolean
    ''' <summary>
    ''' For each sequence row read from SequenzeMail, builds one shared filter (sParam) and then
    ''' runs up to three independent branches keyed on the recipient slot types 'M', 'A' and 'C'. A
    ''' sequence can therefore produce mails in several branches.
    ''' </summary>
    Private Sub MailSequenzeDocumentiInConsegna(ByRef Azienda As GoAzienda)
        Dim sSQLAz As String
        Dim sMsg As String
        Dim sFrom As String
        Dim sTo As String
        Dim sParam As String
        Try
            If m_Debug Then EventLog.WriteEntry("MailSequenzeDocumentiInConsegna (" & Azienda.NomeDb & ") - Start")

            ' Today's date is converted once, so that the message text and every query of this
            ' pass use the same day value, even if the run crosses midnight.
            Dim iGgMail As Integer = DateToGoData(Now)
            ' -------------------------------------------------------------------------------------------
            '                          SEQUENZE CON AVVISO DI CONSEGNA
            ' -------------------------------------------------------------------------------------------
            Dim GoMail As New GoMailReport.GoMailReport
            ' The report object is configured once outside the loop, so its columns persist across
            ' all sequences; only Title, Message and Query change per send.
            GoMail.ConnectionString = m_ConnectionString
            GoMail.DataBaseName = Azienda.NomeDb
            GoMail.TableWidth = "600px"
            ' The first argument of each column must match an alias in the detail queries; every
            ' detail query selects YDoc and RagSoc for this reason.
            GoMail.TableColumnAdd(New GoMailReport.GoMailReportColumn("YDoc", "N.documento", "30%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            GoMail.TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Ragione sociale", "70%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            ' This connection stays busy with the drAz reader for the whole loop, which is why the
            ' agent and compiler branches open their own connections.
            Using cn As New SqlConnection(Azienda.ConnectionStringAzienda)
                cn.Open()
                sSQLAz = ""
                ' Makes Monday the first day of the week for this session on cn only; the other
                ' connections do not run this statement.
                sSQLAz = sSQLAz & "SET DATEFIRST 1" & vbCrLf
                sSQLAz = sSQLAz & "SELECT    TpSeq," & vbCrLf
                sSQLAz = sSQLAz & "          JSeq," & vbCrLf
                sSQLAz = sSQLAz & "          ObjDConsegna," & vbCrLf
                sSQLAz = sSQLAz & "          MsgDConsegna," & vbCrLf
                sSQLAz = sSQLAz & "          GgDConsegna," & vbCrLf
                sSQLAz = sSQLAz & "          MailFrom," & vbCrLf
                sSQLAz = sSQLAz & "          TpMailTo1," & vbCrLf
                sSQLAz = sSQLAz & "          TpMailTo2," & vbCrLf
                sSQLAz = sSQLAz & "          TpMailTo3," & vbCrLf
                sSQLAz = sSQLAz & "          MailTo1," & vbCrLf
                sSQLAz = sSQLAz & "          MailTo2," & vbCrLf
                sSQLAz = sSQLAz & "          MailTo3" & vbCrLf
                sSQLAz = sSQLAz & "FROM      SequenzeMail" & vbCrLf
                ' Only sequences with the notice flag set and at least one recipient slot whose
                ' type is not 'N' are returned.
                sSQLAz = sSQLAz & "WHERE     NotDConsegna = 1" & vbCrLf
                sSQLAz = sSQLAz & "AND (     TpMailTo1 <> 'N'" & vbCrLf
                sSQLAz = sSQLAz & "OR        TpMailTo2 <> 'N'" & vbCrLf
                sSQLAz = sSQLAz & "OR        TpMailTo3 <> 'N')"
                Using cmAz As New SqlCommand(sSQLAz, cn)
                    cmAz.CommandType = CommandType.Text
                    cmAz.CommandTimeout = Azienda.CommandTimeout
                    Dim drAz As SqlDataReader = cmAz.ExecuteReader()
                    While drAz.Read
                        sFrom = drAz.Item("MailFrom").ToString.Trim
                        sMsg = drAz.Item("MsgDConsegna").ToString.Trim
                        ' The [DATA] placeholder in the configured message is replaced with
                        ' today's date as text produced by the report object.
                        sMsg = sMsg.Replace("[DATA]", GoMail.GoDataToText(iGgMail))
                        ' sParam starts with WHERE and is appended right after the join in every
                        ' later query, so the agent and compiler filters must follow it as AND
                        ' lines before GROUP BY. Sequence keys are quoted, with single quotes
                        ' doubled.
                        sParam = ""
                        sParam = sParam & "WHERE  DocTes.TpDoc   = '" & drAz.Item("TpSeq").ToString.Replace("'", "''") & "'" & vbCrLf
                        sParam = sParam & "AND    DocTes.JSeqDoc = '" & drAz.Item("JSeq").ToString.Replace("'", "''") & "'" & vbCrLf
                        sParam = sParam & "AND    EXISTS (SELECT TOP 1 DocRig.RigaId" & vbCrLf
                        sParam = sParam & "               FROM   DocRig WITH (NOLOCK)" & vbCrLf
                        sParam = sParam & "               WHERE  DocRig.DocId     =  DocTes.DocId" & vbCrLf
                        sParam = sParam & "               AND    DocRig.Evaso     =  'N'" & vbCrLf
                        sParam = sParam & "               AND    DocRig.DConsegna <> 0" & vbCrLf
                        ' A document qualifies when it has a row with Evaso = 'N', a nonzero
                        ' DConsegna, and today's converted value between DConsegna and
                        ' GoDataConsegnaAdd(DConsegna, GgDConsegna). For example, with GgDConsegna
                        ' = 3, the window runs from the row's DConsegna to that date advanced by
                        ' 3. GgDConsegna is inserted unquoted, as a number.
                        sParam = sParam & "               AND    dbo.GoDataToConsegna(" & iGgMail.ToString & ") BETWEEN DocRig.DConsegna AND dbo.GoDataConsegnaAdd(DocRig.DConsegna," & drAz.Item("GgDConsegna").ToString & "))" & vbCrLf
                        ' The fixed-address branch runs only if at least one slot has type 'M' and
                        ' a nonblank address, so a slot of type 'M' with an empty address is
                        ' ignored.
                        If (drAz.Item("TpMailTo1").ToString.Trim = "M" And drAz.Item("MailTo1").ToString.Trim <> "") Or
                   (drAz.Item("TpMailTo2").ToString.Trim = "M" And drAz.Item("MailTo2").ToString.Trim <> "") Or
                   (drAz.Item("TpMailTo3").ToString.Trim = "M" And drAz.Item("MailTo3").ToString.Trim <> "") Then
                            ' The recipients are joined with semicolons, with a separator added
                            ' only once sTo is nonempty. For example, MailTo1 "a", slot 2 not 'M',
                            ' MailTo3 "c" gives "a;c".
                            sTo = ""
                            If drAz.Item("TpMailTo1").ToString.Trim = "M" And drAz.Item("MailTo1").ToString.Trim <> "" Then
                                sTo = sTo + (IIf(sTo <> "", ";", "") + drAz.Item("MailTo1").ToString.Trim)
                            End If
                            If drAz.Item("TpMailTo2").ToString.Trim = "M" And drAz.Item("MailTo2").ToString.Trim <> "" Then
                                sTo = sTo + (IIf(sTo <> "", ";", "") + drAz.Item("MailTo2").ToString.Trim)
                            End If
                            If drAz.Item("TpMailTo3").ToString.Trim = "M" And drAz.Item("MailTo3").ToString.Trim <> "" Then
                                sTo = sTo + (IIf(sTo <> "", ";", "") + drAz.Item("MailTo3").ToString.Trim)
                            End If
                            ' sSQLAz can be reused here because the outer command has already been
                            ' executed with its text.
                            sSQLAz = ""
                            sSQLAz = sSQLAz & "SELECT CONVERT(varchar(4), DocTes.Anno)+'/'+DocTes.JSeqDoc+'/'+CONVERT(varchar(9), DocTes.YDoc) AS YDoc," & vbCrLf
                            sSQLAz = sSQLAz & "       CliFor.RagSoc" & vbCrLf
                            sSQLAz = sSQLAz & "FROM   DocTes      WITH (NOLOCK)" & vbCrLf
                            sSQLAz = sSQLAz & "INNER  JOIN CliFor WITH (NOLOCK)" & vbCrLf
                            sSQLAz = sSQLAz & "ON     CliFor.TpConto = DocTes.TpConto" & vbCrLf
                            sSQLAz = sSQLAz & "AND    CliFor.JConto  = DocTes.JConto" & vbCrLf
                            sSQLAz = sSQLAz & sParam & vbCrLf
                            ' Grouping collapses the several qualifying rows of one document into
                            ' a single table line.
                            sSQLAz = sSQLAz & "GROUP BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc, CliFor.RagSoc" & vbCrLf
                            sSQLAz = sSQLAz & "ORDER BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc"
                            ' ObjDConsegna serves both as the report title and as the mail subject
                            ' passed to MailSend.
                            GoMail.Title = drAz.Item("ObjDConsegna")
                            GoMail.Message = sMsg
                            GoMail.Query = sSQLAz
                            GoMail.ReportHtmlExecuteQuery()
                            ' Mail is sent only when the query produced rows, so a sequence with
                            ' nothing due sends no empty report.
                            If GoMail.QueryHtmlRowsCount <> 0 Then
                                MailSend(Azienda, "", sFrom, sTo, "", "", drAz.Item("ObjDConsegna"), GoMail.HtmlText, "", "", 0)
                            End If
                        End If
                        ' The agent branch ignores the MailTo columns; its recipients come from
                        ' CliFor records of TpConto 'F' whose JConto equals the document's agent
                        ' code.
                        If drAz.Item("TpMailTo1").ToString.Trim = "A" Or drAz.Item("TpMailTo2").ToString.Trim = "A" Or drAz.Item("TpMailTo3").ToString.Trim = "A" Then
                            Using cnAg As New SqlConnection(Azienda.ConnectionStringAzienda)
                                cnAg.Open()
                                sSQLAz = ""
                                sSQLAz = sSQLAz & "SELECT DocTes.JAgente," & vbCrLf
                                sSQLAz = sSQLAz & "       CliFor.EMail" & vbCrLf
                                sSQLAz = sSQLAz & "FROM   DocTes      WITH (NOLOCK)" & vbCrLf
                                sSQLAz = sSQLAz & "INNER  JOIN CliFor WITH (NOLOCK)" & vbCrLf
                                sSQLAz = sSQLAz & "ON     CliFor.TpConto = 'F'" & vbCrLf
                                sSQLAz = sSQLAz & "AND    CliFor.JConto  = DocTes.JAgente" & vbCrLf
                                sSQLAz = sSQLAz & sParam & vbCrLf
                                ' Documents with agent code 0 are excluded, and grouping yields
                                ' one reader row per agent and e-mail pair, so each agent gets one
                                ' mail per sequence.
                                sSQLAz = sSQLAz & "AND    DocTes.JAgente <> 0" & vbCrLf
                                sSQLAz = sSQLAz & "GROUP BY DocTes.JAgente, CliFor.EMail"
                                Using cmAg As New SqlCommand(sSQLAz, cnAg)
                                    cmAg.CommandType = CommandType.Text
                                    cmAg.CommandTimeout = Azienda.CommandTimeout
                                    Dim drAg As SqlDataReader = cmAg.ExecuteReader()
                                    While drAg.Read

                                        sSQLAz = ""
                                        sSQLAz = sSQLAz & "SELECT CONVERT(varchar(4), DocTes.Anno)+'/'+DocTes.JSeqDoc+'/'+CONVERT(varchar(9), DocTes.YDoc) AS YDoc," & vbCrLf
                                        sSQLAz = sSQLAz & "       CliFor.RagSoc" & vbCrLf
                                        sSQLAz = sSQLAz & "FROM   DocTes      WITH (NOLOCK)" & vbCrLf
                                        sSQLAz = sSQLAz & "INNER  JOIN CliFor WITH (NOLOCK)" & vbCrLf
                                        sSQLAz = sSQLAz & "ON     CliFor.TpConto = DocTes.TpConto" & vbCrLf
                                        sSQLAz = sSQLAz & "AND    CliFor.JConto  = DocTes.JConto" & vbCrLf
                                        sSQLAz = sSQLAz & sParam & vbCrLf
                                        ' This narrows the shared filter to the current agent; the
                                        ' code is inserted unquoted, as a number.
                                        sSQLAz = sSQLAz & "AND    DocTes.JAgente = " & drAg.Item("JAgente").ToString & vbCrLf
                                        sSQLAz = sSQLAz & "GROUP BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc, CliFor.RagSoc" & vbCrLf
                                        sSQLAz = sSQLAz & "ORDER BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc"
                                        ' The title shows the agent's address, while the subject
                                        ' sent at the next MailSend call stays the plain
                                        ' ObjDConsegna.
                                        GoMail.Title = drAz.Item("ObjDConsegna") + " - AGENTE - " + drAg.Item("EMail")
                                        GoMail.Message = sMsg
                                        GoMail.Query = sSQLAz
                                        GoMail.ReportHtmlExecuteQuery()
                                        If GoMail.QueryHtmlRowsCount <> 0 Then
                                            ' The agent's CliFor e-mail is the sole recipient, and
                                            ' the body lists only that agent's qualifying
                                            ' documents.
                                            MailSend(Azienda, "", sFrom, drAg.Item("EMail"), "", "", drAz.Item("ObjDConsegna"), GoMail.HtmlText, "", "", 0)
                                        End If
                                    End While
                                End Using
                                cnAg.Close()
                            End Using
                        End If
                        ' The compiler branch takes its addresses from Dipendenti, matched on JTab
                        ' to the document's JCompilatore, and excludes documents whose compiler
                        ' code is blank.
                        If drAz.Item("TpMailTo1").ToString.Trim = "C" Or drAz.Item("TpMailTo2").ToString.Trim = "C" Or drAz.Item("TpMailTo3").ToString.Trim = "C" Then
                            Using cnComp As New SqlConnection(Azienda.ConnectionStringAzienda)
                                cnComp.Open()
                                sSQLAz = ""
                                sSQLAz = sSQLAz & "SELECT DocTes.JCompilatore," & vbCrLf
                                sSQLAz = sSQLAz & "       Dipendenti.EMail" & vbCrLf
                                sSQLAz = sSQLAz & "FROM   DocTes          WITH (NOLOCK)" & vbCrLf
                                sSQLAz = sSQLAz & "INNER  JOIN Dipendenti WITH (NOLOCK)" & vbCrLf
                                sSQLAz = sSQLAz & "ON     Dipendenti.JTab = DocTes.JCompilatore" & vbCrLf
                                sSQLAz = sSQLAz & sParam & vbCrLf
                                sSQLAz = sSQLAz & "AND    DocTes.JCompilatore <> ''" & vbCrLf
                                ' One reader row per compiler and e-mail pair drives one report
                                ' and mail each.
                                sSQLAz = sSQLAz & "GROUP BY DocTes.JCompilatore, Dipendenti.EMail"
                                Using cmComp As New SqlCommand(sSQLAz, cnComp)
                                    cmComp.CommandType = CommandType.Text
                                    cmComp.CommandTimeout = Azienda.CommandTimeout
                                    Dim drComp As SqlDataReader = cmComp.ExecuteReader()
                                    While drComp.Read

                                        sSQLAz = ""
                                        sSQLAz = sSQLAz & "SELECT CONVERT(varchar(4), DocTes.Anno)+'/'+DocTes.JSeqDoc+'/'+CONVERT(varchar(9), DocTes.YDoc) AS YDoc," & vbCrLf
                                        sSQLAz = sSQLAz & "       CliFor.RagSoc" & vbCrLf
                                        sSQLAz = sSQLAz & "FROM   DocTes      WITH (NOLOCK)" & vbCrLf
                                        sSQLAz = sSQLAz & "INNER  JOIN CliFor WITH (NOLOCK)" & vbCrLf
                                        sSQLAz = sSQLAz & "ON     CliFor.TpConto = DocTes.TpConto" & vbCrLf
                                        sSQLAz = sSQLAz & "AND    CliFor.JConto  = DocTes.JConto" & vbCrLf
                                        sSQLAz = sSQLAz & sParam & vbCrLf
                                        ' Compiler codes are text, so the value is quoted with
                                        ' single quotes doubled, unlike the numeric agent code.
                                        sSQLAz = sSQLAz & "AND    DocTes.JCompilatore = '" & drComp.Item("JCompilatore").ToString.Replace("'", "''") & "'" & vbCrLf
                                        sSQLAz = sSQLAz & "GROUP BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc, CliFor.RagSoc" & vbCrLf
                                        ' Unlike the other detail queries, this ordering also
                                        ' sorts by company name after the document key.
                                        sSQLAz = sSQLAz & "ORDER BY DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc, CliFor.RagSoc"
                                        GoMail.Title = drAz.Item("ObjDConsegna") + " - COMPILATORE - " + drComp.Item("EMail")
                                        GoMail.Message = sMsg
                                        GoMail.Query = sSQLAz
                                        GoMail.ReportHtmlExecuteQuery()
                                        If GoMail.QueryHtmlRowsCount <> 0 Then
                                            ' Each compiler receives only the documents they
                                            ' compiled that fall in the window.
                                            MailSend(Azienda, "", sFrom, drComp.Item("EMail"), "", "", drAz.Item("ObjDConsegna"), GoMail.HtmlText, "", "", 0)
                                        End If
                                    End While
                                End Using
                                cnComp.Close()
                            End Using
                        End If
                    End While
                    ' Closing the outer reader releases cn before the debug entry and the end of
                    ' the Using block.
                    drAz.Close()
                End Using
                If m_Debug Then EventLog.WriteEntry("MailSequenzeDocumentiInConsegna (" & Azienda.NomeDb & ") - OK")
            End Using

        Catch ex As Exception
            ' A failure at any point stops the remaining sequences for this company; only the
            ' message text is logged, tagged with the database name.
            EventLog.WriteEntry("MailSequenzeDocumentiInConsegna (" & Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try


    End Sub


End Class
