' Sends scheduled notification e-mails for one company database, with one routine per check. Each
' routine starts the same way: it reads its mail settings from sp_MailService_Key using a fixed
' service id, then closes that connection. It stops early when a key setting is empty. Otherwise
' it builds one or more HTML table reports with GoMailReport and calls MailSend only when a report
' returned rows. The first routine sends each supplier its own list of open order lines; the
' others run fixed stored procedures for LIFO/FIFO discrepancies, lots near expiry, and gaps in
' sales invoice and protocol numbering. Every routine catches any exception and writes it to
' EventLog instead of passing it to the caller.
Imports System.Data.SqlClient
Imports GoPlusService.GoPlusServiceModule
Imports System.Web.Services.Protocols
Imports System.Net.Mime.MediaTypeNames

Partial Public Class GoPlusService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Runs in two phases on separate connections. First it reads the delivery-date mode
    ''' (sp_ParamGen_Key) and the settings for service 12. Then one grouped query lists each
    ''' counterpart that has at least one qualifying open line, and for each one a detail query
    ''' builds that counterpart's table. The mail goes to the counterpart's EMailOfnRit address,
    ''' with MailTo passed as a separate argument.
    ''' </summary>
    Private Sub MailSollecitoFornitoriPerOrdiniInRitardoDiConsegna(ByRef Azienda As GoAzienda)
        Try
            If m_Debug Then EventLog.WriteEntry("MailSollecitoFornitoriPerOrdiniInRitardoDiConsegna (" & Azienda.NomeDb & ") - Start")

            ' Selects this routine's row in sp_MailService_Key; the other routines here use 13, 14
            ' and 16.
            Dim ServizioId As Int16 = 12
            Dim OggettoAnno As Integer
            ' Packs today's date into an integer of the form yyyymmdd: month 3, day 7 of year Y
            ' gives Y*10000 + 300 + 7. The SQL below compares this same numeric form with
            ' DocRig.DConsegna, and GoDataToText formats it.
            OggettoAnno = Year(Now) * 10000 + Month(Now) * 100 + Day(Now)
            Dim SqlQuery As String
            Dim MailTo As String = ""
            Dim MailObj As String = ""
            Dim MailMsg As String = ""
            ' Number of days after each delivery date during which a line is still reported. If no
            ' settings row is found it stays 0, and the detail query then matches only lines due
            ' exactly today.
            Dim MailGg As Int16 = 0
            ' Keeps "D" when sp_ParamGen_Key returns no row. Only the value "S" switches the
            ' delivery column to week display.
            Dim TpConsegna As String = "D"


            ' The settings are read on a short-lived connection, so no reader is still open when
            ' the report queries run later.
            Using GoCnAz As New SqlConnection(Azienda.ConnectionStringAzienda)
                GoCnAz.Open()

                '## Parametri general
                Using GoCmd As New SqlCommand("sp_ParamGen_Key", GoCnAz)
                    GoCmd.CommandType = CommandType.StoredProcedure
                    GoCmd.CommandTimeout = Azienda.CommandTimeout

                    ' Only the first row is used. If TpConsegna is DBNull, the implicit conversion
                    ' to String throws, and the outer Catch ends the whole routine.
                    Dim Dr As SqlDataReader = GoCmd.ExecuteReader

                    If Dr.Read Then
                        TpConsegna = Dr("TpConsegna")
                    End If

                    Dr.Close()
                End Using

                '## Parametri ServiceId
                Using GoCmd As New SqlCommand("sp_MailService_Key", GoCnAz)
                    GoCmd.CommandType = CommandType.StoredProcedure
                    GoCmd.CommandTimeout = Azienda.CommandTimeout

                    With GoCmd
                        .Parameters.Add("ServiceId", SqlDbType.SmallInt)
                        .Parameters("ServiceId").Direction = ParameterDirection.Input
                        .Parameters("ServiceId").Value = ServizioId
                    End With

                    Dim Dr As SqlDataReader = GoCmd.ExecuteReader

                    If Dr.Read Then
                        MailTo = Dr("MailTo").ToString.Trim
                        MailObj = Dr("MailObj").ToString.Trim
                        MailMsg = Dr("MailMsg").ToString.Trim
                        ' A DBNull here also throws on conversion to Int16 and ends the routine
                        ' through the Catch.
                        MailGg = Dr("MailGg")
                    End If

                    Dr.Close()
                End Using
            End Using

            ' This routine gates on the subject, not on MailTo as the other routines do. With no
            ' settings row the subject is empty and nothing is sent; an empty MailTo still lets
            ' the supplier mails go out.
            If MailObj = "" Then Exit Sub

            ' One report object serves every supplier. The columns are added once here, and the
            ' loop only resets Title, Message and Query before each run.
            Dim MailReport As New GoMailReport.GoMailReport

            MailReport.ConnectionString = m_ConnectionString
            MailReport.ConnectionStringExcelAdoDb = m_ConnectionExcelString
            MailReport.DataBaseName = Azienda.NomeDb
            MailReport.TableWidth = "100%"
            ' The first argument of each column must match a column name returned by the detail
            ' query built inside the loop, such as YDoc, DDoc or QtResiduo.
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("YDoc", "N.ordine", "9%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DDoc", "Data", "7%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Ca", "Cod.articolo", "15%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesArt", "Descrizione", "30%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Um", "UM", "2%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Qt", "Ordinato", "10%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtEvaso", "Evaso", "10%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtResiduo", "Residuo", "10%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True, "", "", False, "", False, "", 0))
            ' IIf evaluates both branches and returns Object. The week type is chosen only when
            ' TpConsegna is exactly "S"; any other value, including the default "D", shows a plain
            ' date.
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DConsegna", "Consegna", "7%", IIf(TpConsegna = "S", GoMailReport.GoMailReportColumn.eVarType.VarWeek, GoMailReport.GoMailReportColumn.eVarType.VarDate), "", False, "", "", False, "", False, "", 0))

            ' The [DATA] placeholder is filled once before the loop, so every supplier receives
            ' the same message text.
            MailMsg = MailMsg.Replace("[DATA]", MailReport.GoDataToText(OggettoAnno))

            SqlQuery = ""
            ' Makes Monday the first weekday for this batch before the dbo delivery-date functions
            ' in the WHERE clause run.
            SqlQuery = SqlQuery + "SET DATEFIRST 1" & vbCrLf
            SqlQuery = SqlQuery + "SELECT    DocTes.TpConto," & vbCrLf
            SqlQuery = SqlQuery + "          DocTes.JConto," & vbCrLf
            SqlQuery = SqlQuery + "          CliFor.EMailOfnRit" & vbCrLf
            SqlQuery = SqlQuery + "FROM      DocTes      WITH (NOLOCK)" & vbCrLf
            SqlQuery = SqlQuery + "INNER     JOIN CliFor WITH (NOLOCK) ON  CliFor.TpConto = DocTes.TpConto" & vbCrLf
            SqlQuery = SqlQuery + "                                    AND CliFor.JConto  = DocTes.JConto" & vbCrLf
            ' Header filter: documents of type OFN that are not evaded (Evaso 'N'), have Sospeso =
            ' 1, and belong to a counterpart with a non-empty EMailOfnRit address.
            SqlQuery = SqlQuery + "WHERE     DocTes.TpDoc       =  'OFN'" & vbCrLf
            SqlQuery = SqlQuery + "AND       DocTes.Evaso       =  'N'" & vbCrLf
            SqlQuery = SqlQuery + "AND       DocTes.Sospeso     =  1" & vbCrLf
            SqlQuery = SqlQuery + "AND       CliFor.EMailOfnRit <> ''" & vbCrLf
            ' Keeps a header only if it has at least one line that has an article (CaId > 0), is
            ' not evaded, has a non-zero delivery date, and whose window contains today. The
            ' window runs from DConsegna to GoDataConsegnaAdd(DConsegna, MailGg), with today
            ' converted by GoDataToConsegna.
            SqlQuery = SqlQuery + "AND       EXISTS (SELECT TOP 1 DocRig.RigaId" & vbCrLf
            SqlQuery = SqlQuery + "                  FROM   DocRig WITH (NOLOCK)" & vbCrLf
            SqlQuery = SqlQuery + "                  WHERE  DocRig.DocId     =  DocTes.DocId" & vbCrLf
            SqlQuery = SqlQuery + "                  AND DocRig.CaId      >  0" & vbCrLf
            SqlQuery = SqlQuery + "                  AND    DocRig.Evaso     =  'N'" & vbCrLf
            SqlQuery = SqlQuery + "                  AND    DocRig.DConsegna <> 0" & vbCrLf
            ' OggettoAnno and MailGg are integers written into the SQL text as literals, not
            ' passed as parameters.
            SqlQuery = SqlQuery + "                  AND    dbo.GoDataToConsegna(" & OggettoAnno.ToString & ") BETWEEN DocRig.DConsegna AND dbo.GoDataConsegnaAdd(DocRig.DConsegna," & MailGg.ToString & "))" & vbCrLf
            ' Grouping leaves one row per counterpart and address, so each supplier receives at
            ' most one mail per run, however many of its orders qualify.
            SqlQuery = SqlQuery + "GROUP BY DocTes.TpConto, DocTes.JConto, CliFor.EMailOfnRit"

            ' The reader Dr stays open for the whole loop. SqlQuery can be reused for the detail
            ' text because this command's text has already been sent.
            Using GoCnAz As New SqlConnection(Azienda.ConnectionStringAzienda)
                GoCnAz.Open()
                Using GoCmd As New SqlCommand(SqlQuery, GoCnAz)
                    GoCmd.CommandType = CommandType.Text
                    GoCmd.CommandTimeout = Azienda.CommandTimeout
                    Dim Dr As SqlDataReader = GoCmd.ExecuteReader
                    While Dr.Read

                        ' The detail query repeats the line filters for one counterpart. TpConto
                        ' is quoted with single quotes doubled; JConto is inserted unquoted as a
                        ' number.
                        SqlQuery = ""
                        SqlQuery = SqlQuery + "SELECT    DocTes.Anno," & vbCrLf
                        SqlQuery = SqlQuery + "          DocTes.JSeqDoc," & vbCrLf
                        SqlQuery = SqlQuery + "          DocTes.YDoc," & vbCrLf
                        SqlQuery = SqlQuery + "          DocTes.DDoc," & vbCrLf
                        SqlQuery = SqlQuery + "          DocTes.JValuta," & vbCrLf
                        SqlQuery = SqlQuery + "          ISNULL(Articoli.Ca, '') AS Ca," & vbCrLf
                        SqlQuery = SqlQuery + "          DocRig.DesArt," & vbCrLf
                        SqlQuery = SqlQuery + "          DocRig.Um," & vbCrLf
                        SqlQuery = SqlQuery + "          DocRig.Qt," & vbCrLf
                        SqlQuery = SqlQuery + "          DocRig.QtEvaso," & vbCrLf
                        SqlQuery = SqlQuery + "          DocRig.Qt - DocRig.QtEvaso AS QtResiduo," & vbCrLf
                        SqlQuery = SqlQuery + "          DocRig.DConsegna" & vbCrLf
                        SqlQuery = SqlQuery + "FROM      DocTes        WITH (NOLOCK)" & vbCrLf
                        SqlQuery = SqlQuery + "INNER     JOIN DocRig   WITH (NOLOCK) ON DocRig.DocId  = DocTes.DocId" & vbCrLf
                        SqlQuery = SqlQuery + "LEFT      JOIN Articoli WITH (NOLOCK) ON Articoli.CaId = DocRig.CaId" & vbCrLf
                        SqlQuery = SqlQuery + "WHERE     DocTes.TpConto   =  '" & Dr("TpConto").ToString.Replace("'", "''") & "'" & vbCrLf
                        SqlQuery = SqlQuery + "AND       DocTes.JConto    =  " & Dr("JConto").ToString & vbCrLf
                        SqlQuery = SqlQuery + "AND       DocTes.TpDoc     =  'OFN'" & vbCrLf
                        SqlQuery = SqlQuery + "AND       DocRig.CaId      >  0" & vbCrLf
                        SqlQuery = SqlQuery + "AND       DocRig.Evaso     =  'N'" & vbCrLf
                        SqlQuery = SqlQuery + "AND       DocRig.DConsegna <> 0" & vbCrLf
                        ' The window end is computed by converting to a real date, adding MailGg
                        ' days, and converting back. For a line due on the 28th of a 30-day month
                        ' with MailGg 5, the end falls on the 3rd of the next month, whereas
                        ' adding 5 to the packed integer would give a day 33. This differs from
                        ' the header query's functions, so a counterpart can be listed yet get
                        ' zero detail rows.
                        SqlQuery = SqlQuery + "AND       " & OggettoAnno.ToString & " BETWEEN DocRig.DConsegna AND dbo.DateToGoData(DATEADD(d," & MailGg.ToString & ",dbo.GoDataToDate(DocRig.DConsegna)))" & vbCrLf
                        SqlQuery = SqlQuery + "ORDER BY DocRig.DDoc, DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc, DocRig.Riga"

                        ' Title and Message are assigned again on every pass, although they hold
                        ' the same values each time.
                        MailReport.Title = MailObj
                        MailReport.Message = MailMsg
                        MailReport.Query = SqlQuery
                        ' QueryHtmlRowsCount and HtmlText are read only after this call for the
                        ' current supplier's query.
                        MailReport.ReportHtmlExecuteQuery()

                        ' When the header and detail windows disagree, this check stops an empty
                        ' table from being mailed.
                        If MailReport.QueryHtmlRowsCount <> 0 Then
                            ' The supplier address is read from the outer reader, which is still
                            ' positioned on the current counterpart row.
                            MailSend(Azienda, "", "", Dr("EMailOfnRit"), "", MailTo, MailObj, MailReport.HtmlText, "", "", 0)
                        End If

                    End While
                    Dr.Close()
                End Using
                ' Logged only after every counterpart has been processed.
                If m_Debug Then EventLog.WriteEntry("MailSollecitoFornitoriPerOrdiniInRitardoDiConsegna (" & Azienda.NomeDb & ") - OK")
            End Using
        Catch Ex As Exception
            ' An exception on any supplier ends the loop, so later suppliers get no mail in this
            ' run. Only the message text is logged.
            EventLog.WriteEntry("MailSollecitoFornitoriPerOrdiniInRitardoDiConsegna (" & Azienda.NomeDb & ") - Errore " + Ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Uses service 13 and produces two independent reports from the stored procedures
    ''' sp_MailProc_ErroriLifo1 and sp_MailProc_ErroriLifo2. Each report with rows is mailed
    ''' separately to MailTo under the same subject.
    ''' </summary>
    Private Sub MailErroriLifo(ByRef Azienda As GoAzienda)
        Try
            Dim ServizioId As Int16 = 13
            If m_Debug Then EventLog.WriteEntry("MailErroriLifo (" & Azienda.NomeDb & ") - Start")

            Dim OggettoAnno As Integer
            OggettoAnno = Year(Now) * 10000 + Month(Now) * 100 + Day(Now)

            Dim MailTo As String = ""
            Dim MailObj As String = ""
            Dim MailMsg As String = ""

            Using GoCnAz As New SqlConnection(Azienda.ConnectionStringAzienda)
                GoCnAz.Open()

                'Parametri ServiceId
                Using GoCmd As New SqlCommand("sp_MailService_Key", GoCnAz)
                    GoCmd.CommandType = CommandType.StoredProcedure
                    GoCmd.CommandTimeout = Azienda.CommandTimeout

                    With GoCmd
                        .Parameters.Add("ServiceId", SqlDbType.SmallInt)
                        .Parameters("ServiceId").Direction = ParameterDirection.Input
                        .Parameters("ServiceId").Value = ServizioId
                    End With

                    Dim Dr As SqlDataReader = GoCmd.ExecuteReader

                    If Dr.Read Then
                        MailTo = Dr("MailTo").ToString.Trim
                        MailObj = Dr("MailObj").ToString.Trim
                        MailMsg = Dr("MailMsg").ToString.Trim
                    End If

                    Dr.Close()
                End Using

            End Using

            ' Without a recipient neither check runs.
            If MailTo = "" Then Exit Sub

            'Prezzi a zero
            Dim MailReport As New GoMailReport.GoMailReport

            ' GoDataToText is called here before the connection properties are set.
            MailMsg = MailMsg.Replace("[DATA]", MailReport.GoDataToText(OggettoAnno))

            MailReport.ConnectionString = m_ConnectionString
            MailReport.DataBaseName = Azienda.NomeDb
            ' The subject stays MailObj, and the suffix appears only in the report title.
            MailReport.Title = MailObj & " - Prezzi acquisto a zero/negativi"
            MailReport.Message = MailMsg
            MailReport.TableWidth = "900px"

            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("YDocExt", "N.documento", "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DDoc", "Data documento", "10%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Ca", "Codice articolo", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesArt", "Descrizione", "30%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Um", "UM", "5%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Qt", "Quantità", "10%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:Um", True, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("PzNetto", "Prezzo", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "P:JValuta", True, "", "", False, "", False, "", 0))

            ' The report runs a stored procedure by name, where the first routine gave it SQL
            ' text.
            MailReport.Query = "sp_MailProc_ErroriLifo1"
            MailReport.ReportHtmlExecuteQuery()

            If MailReport.QueryHtmlRowsCount <> 0 Then
                MailSend(Azienda, "", "", MailTo, "", "", MailObj, MailReport.HtmlText, "", "", 0)
            End If

            'Quantità differenti
            Dim GoMailReportBis As New GoMailReport.GoMailReport

            GoMailReportBis.ConnectionString = m_ConnectionString
            GoMailReportBis.DataBaseName = Azienda.NomeDb
            GoMailReportBis.TableWidth = "900px"

            GoMailReportBis.TableColumnAdd(New GoMailReport.GoMailReportColumn("Ca", "Codice articolo", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            GoMailReportBis.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesArt", "Descrizione", "35%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            GoMailReportBis.TableColumnAdd(New GoMailReport.GoMailReportColumn("Um", "UM", "5%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            GoMailReportBis.TableColumnAdd(New GoMailReport.GoMailReportColumn("DEsi", "Data esistenza", "10%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
            GoMailReportBis.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtMaga", "Esistenza magazzino", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:Um", True, "", "", False, "", False, "", 0))
            GoMailReportBis.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtLifo", "Esistenza LIFO/FIFO", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:Um", True, "", "", False, "", False, "", 0))

            GoMailReportBis.Query = "sp_MailProc_ErroriLifo2"
            GoMailReportBis.ReportHtmlExecuteQuery()

            If GoMailReportBis.QueryHtmlRowsCount <> 0 Then
                ' This check is sent even if the first one produced no mail, and the other way
                ' round.
                MailSend(Azienda, "", "", MailTo, "", "", MailObj, GoMailReportBis.HtmlText, "", "", 0)
            End If

            If m_Debug Then EventLog.WriteEntry("MailErroriLifo (" & Azienda.NomeDb & ") - OK")
        Catch Ex As Exception
            EventLog.WriteEntry("MailErroriLifo (" & Azienda.NomeDb & ") - Errore " + Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uses service 14. It asks CheckExecService before reading any settings, and it is the only
    ''' routine here that passes a sender address, taken from MailSmtpUser.
    ''' </summary>
    Private Sub MailLottiInPreScadenza(ByRef Azienda As GoAzienda)
        Try
            If m_Debug Then EventLog.WriteEntry("MailLottiInPreScadenza (" & Azienda.NomeDb & ") - Start")

            Dim ServizioId As Int16 = 14
            Dim OggettoAnno As Integer
            Dim MailFrom As String = ""
            Dim MailTo As String = ""
            Dim MailObj As String = ""
            Dim MailMsg As String = ""

            OggettoAnno = Year(Now) * 10000 + Month(Now) * 100 + Day(Now)

            ' A result of 0 skips the routine before any database read for this service.
            If CheckExecService(Azienda, ServizioId) = 0 Then Exit Sub

            Using GoCnAz As New SqlConnection(Azienda.ConnectionStringAzienda)
                GoCnAz.Open()

                '## Parametri generali
                Using GoCmd As New SqlCommand("sp_MailService_Key", GoCnAz)
                    GoCmd.CommandType = CommandType.StoredProcedure
                    GoCmd.CommandTimeout = Azienda.CommandTimeout

                    With GoCmd
                        .Parameters.Add("ServiceId", SqlDbType.SmallInt)
                        .Parameters("ServiceId").Direction = ParameterDirection.Input
                        .Parameters("ServiceId").Value = ServizioId
                    End With

                    Dim Dr As SqlDataReader = GoCmd.ExecuteReader

                    If Dr.Read Then
                        ' MailFrom is passed as MailSend's second argument. The other routines
                        ' pass "" there.
                        MailFrom = Dr("MailSmtpUser").ToString.Trim
                        MailTo = Dr("MailTo").ToString.Trim
                        MailObj = Dr("MailObj").ToString.Trim
                        MailMsg = Dr("MailMsg").ToString.Trim
                    End If

                    Dr.Close()
                End Using

            End Using

            If MailTo = "" Then Exit Sub

            Dim MailReport As New GoMailReport.GoMailReport

            ' Here the placeholder is filled in the subject as well as the body.
            MailObj = MailObj.Replace("[DATA]", MailReport.GoDataToText(OggettoAnno))
            MailMsg = MailMsg.Replace("[DATA]", MailReport.GoDataToText(OggettoAnno))

            MailReport.ConnectionString = m_ConnectionString
            MailReport.DataBaseName = Azienda.NomeDb
            MailReport.Title = MailObj
            MailReport.Message = MailMsg
            MailReport.TableWidth = "1200px"
            ' Hex colours for the header and row cells of the generated table.
            MailReport.TableTitleBackColor = "#d2691e"
            MailReport.TableTitleForeColor = "#ffffff"
            MailReport.TableRowBackColor = "#f7f7f7"
            MailReport.TableRowForeColor = "#000000"

            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("JDep", "Deposito", "5%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Ca", "Codice articolo", "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesArt", "Descrizione", "27%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesMarca", "Marca", "14%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("YLotto", "Lotto", "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DScadenza", "Scadenza", "6%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
            ' Numeric columns passed an empty fifth argument, where the quantity columns in the
            ' other routines pass "Q:UM" or "Q:Um".
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("GgPreScadenza", "Giorni pre scadenza", "6%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", True, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("GgResiduo", "Giorni residuo", "6%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", True, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtEsi", "Giacenza", "6%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", True, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesAllarme", "Stato", "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))

            ' The stored procedure decides which lots are listed; this routine only formats and
            ' sends the result.
            MailReport.Query = "sp_MailProc_LottiPreScadenza"
            MailReport.ReportHtmlExecuteQuery()

            If MailReport.QueryHtmlRowsCount <> 0 Then
                MailSend(Azienda, MailFrom, "", MailTo, "", "", MailObj, MailReport.HtmlText, "", "", 0)
            End If

            If m_Debug Then EventLog.WriteEntry("MailLottiInPreScadenza (" & Azienda.NomeDb & ") - OK")
        Catch Ex As Exception
            EventLog.WriteEntry("MailLottiInPreScadenza (" & Azienda.NomeDb & ") - Errore " + Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uses service 16 and runs two checks with identical settings, sp_MailProc_CheckProgFatVen and
    ''' sp_MailProc_CheckProgProtVen. Each one mails its own table to MailTo when it returns rows.
    ''' </summary>
    Private Sub MailControlloProgressivoFatturaProtocolloVendita(ByRef Azienda As GoAzienda)
        Try
            If m_Debug Then EventLog.WriteEntry("MailControlloProgressivoFatturaProtocolloVendita (" & Azienda.NomeDb & ") - Start")

            Dim ServizioId As Int16 = 16
            Dim OggettoAnno As Integer = Year(Now) * 10000 + Month(Now) * 100 + Day(Now)
            Dim MailTo As String = ""
            Dim MailObj As String = ""
            Dim MailMsg As String = ""

            Using GoCnAz As New SqlConnection(Azienda.ConnectionStringAzienda)
                GoCnAz.Open()

                '## Parametri della service request 
                Using GoCmd As New SqlCommand("sp_MailService_Key", GoCnAz)
                    GoCmd.CommandType = CommandType.StoredProcedure
                    GoCmd.CommandTimeout = Azienda.CommandTimeout

                    With GoCmd
                        .Parameters.Add("ServiceId", SqlDbType.SmallInt)
                        .Parameters("ServiceId").Direction = ParameterDirection.Input
                        .Parameters("ServiceId").Value = ServizioId
                    End With

                    Dim Dr As SqlDataReader = GoCmd.ExecuteReader

                    If Dr.Read Then
                        MailTo = Dr("MailTo").ToString.Trim
                        MailObj = Dr("MailObj").ToString.Trim
                        MailMsg = Dr("MailMsg").ToString.Trim
                    End If

                    Dr.Close()
                End Using
            End Using

            ' Without a recipient neither check runs.
            If MailTo = "" Then Exit Sub

            '## Controllo progressivo documento
            Dim GoMailReportFat As New GoMailReport.GoMailReport

            ' This replacement fills the placeholder that both reports then share.
            MailMsg = MailMsg.Replace("[DATA]", GoMailReportFat.GoDataToText(OggettoAnno))

            GoMailReportFat.ConnectionString = m_ConnectionString
            GoMailReportFat.DataBaseName = Azienda.NomeDb
            GoMailReportFat.Title = MailObj
            GoMailReportFat.Message = MailMsg
            ' The three columns add up to 100% of a narrow fixed width.
            GoMailReportFat.TableWidth = "210px"
            GoMailReportFat.TableColumnAdd(New GoMailReport.GoMailReportColumn("AnnoFat", "Anno fattura", "30%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
            GoMailReportFat.TableColumnAdd(New GoMailReport.GoMailReportColumn("JSeqFat", "Sequenza fattura", "30%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            GoMailReportFat.TableColumnAdd(New GoMailReport.GoMailReportColumn("YFat", "Numero fattura", "40%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))

            GoMailReportFat.Query = "sp_MailProc_CheckProgFatVen"
            GoMailReportFat.ReportHtmlExecuteQuery()

            ' Sent independently of the protocol check below.
            If GoMailReportFat.QueryHtmlRowsCount <> 0 Then MailSend(Azienda, "", "", MailTo, "", "", MailObj, GoMailReportFat.HtmlText, "", "", 0)

            '## Controllo progressivo protocollo
            Dim GoMailReportProt As New GoMailReport.GoMailReport

            ' This finds no placeholder, because MailMsg was already filled at the first
            ' replacement, so the text is unchanged.
            MailMsg = MailMsg.Replace("[DATA]", GoMailReportProt.GoDataToText(OggettoAnno))

            GoMailReportProt.ConnectionString = m_ConnectionString
            GoMailReportProt.DataBaseName = Azienda.NomeDb
            GoMailReportProt.Title = MailObj
            ' Both mails carry the same subject and message, so only the column headers tell the
            ' recipient which check a mail belongs to.
            GoMailReportProt.Message = MailMsg
            GoMailReportProt.TableWidth = "210px"
            GoMailReportProt.TableColumnAdd(New GoMailReport.GoMailReportColumn("AnnoProt", "Anno protocollo", "30%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))
            GoMailReportProt.TableColumnAdd(New GoMailReport.GoMailReportColumn("JSeqProt", "Sequenza protocollo", "30%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            GoMailReportProt.TableColumnAdd(New GoMailReport.GoMailReportColumn("YProt", "Numero protocollo", "40%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "", False, "", "", False, "", False, "", 0))

            GoMailReportProt.Query = "sp_MailProc_CheckProgProtVen"
            GoMailReportProt.ReportHtmlExecuteQuery()

            ' Sent whether or not the invoice check produced a mail.
            If GoMailReportProt.QueryHtmlRowsCount <> 0 Then MailSend(Azienda, "", "", MailTo, "", "", MailObj, GoMailReportProt.HtmlText, "", "", 0)

            If m_Debug Then EventLog.WriteEntry("MailControlloProgressivoFatturaProtocolloVendita (" & Azienda.NomeDb & ") - OK")
        Catch Ex As Exception
            ' An exception in the invoice check also skips the protocol check, since both share
            ' this single Try block.
            EventLog.WriteEntry("MailControlloProgressivoFatturaProtocolloVendita (" & Azienda.NomeDb & ") - Errore " + Ex.Message)
        End Try
    End Sub

End Class
