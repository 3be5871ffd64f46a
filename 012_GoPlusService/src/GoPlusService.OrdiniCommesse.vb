' Builds and mails two scheduled report e-mails for one company database, using settings read from
' its stored procedures. MailOrdiniInRitardoDiConsegna reads general parameters and the mail
' settings for the OCL or OFN service. It assembles a SQL text query of unfulfilled order rows
' whose delivery date lies in each account's warning window, and has GoMailReport run it into HTML
' and, optionally, an Excel file. MailCommesseFuoriBudget reads Esercizio and mail settings, then
' loops over commesse, calling sp_Commessa_Totali for each one and adding a report row when
' actuals exceed a nonzero budget. Both return without sending when no recipient is configured,
' send only when the report has rows, and write exceptions to the event log instead of raising
' them.
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class GoPlusService
  Inherits System.ServiceProcess.ServiceBase

  ''' <summary>
  ''' Excel ADO connection string handed to the report object; only the delayed-delivery mail passes
  ''' it on, because only that report can produce an Excel attachment.
  ''' </summary>
  Private m_ConnectionExcelString As String

#Region "Mail ordini in ritardo di consegna"
  ''' <summary>
  ''' TpDoc selects the document family: "OCL" picks service 7 and customer labels, and any other
  ''' value picks service 8 and supplier labels. The OFN-only stock filters are added only when
  ''' TpDoc equals "OFN" exactly.
  ''' </summary>
  Private Sub MailOrdiniInRitardoDiConsegna(ByRef Azienda As GoAzienda, ByVal TpDoc As String)
    Try
      ' Start and OK entries are written only in debug mode, but errors are always logged in the
      ' Catch block.
      If m_Debug = True Then
        EventLog.WriteEntry("MailOrdiniInRitardoDiConsegna (" & Azienda.NomeDb & ") - Start")
      End If

      '-----------------------------------------------------------
      '--Controllo ordini in ritardo di consegna e spedizione mail
      '-----------------------------------------------------------
      Dim ServiceOCLId As Int16 = 7
      Dim ServiceOFNId As Int16 = 8
      ' Today in the integer form used by GoDataToText and concatenated into the SQL text below.
      Dim DOggi As Integer = DateToGoData(Now)

      Dim MailTo As String = ""
      Dim MailObj As String = ""
      Dim MailMsg As String = ""
      Dim MailType As String = ""
      Dim MailExcel As Boolean = False

      ' Keep these defaults. If sp_ParamGen_Key returns no row, ScorteDeposito stays False and
      ' TpConsegna stays "D", which selects a date-typed delivery column and the Articoli stock
      ' threshold.
      Dim ScorteDeposito As Boolean
      Dim TpConsegna As String = "D"
      Using ConnectionAzienda As New SqlConnection(Azienda.ConnectionStringAzienda)
        ConnectionAzienda.Open()

        Using cmSql As New SqlCommand("sp_ParamGen_Key", ConnectionAzienda)
          cmSql.CommandType = CommandType.StoredProcedure
          cmSql.CommandTimeout = Azienda.CommandTimeout

          Dim drSql As SqlClient.SqlDataReader
          drSql = cmSql.ExecuteReader()
          If drSql.Read Then
            ' The column is converted straight to Boolean, so a DBNull here raises an exception
            ' and ends the run in the Catch block.
            ScorteDeposito = drSql("ScorteDeposito")
            TpConsegna = drSql("TpConsegna")
          End If

          drSql.Close()
        End Using

        Using cmSql As New SqlCommand("sp_MailService_Key", ConnectionAzienda)
          cmSql.CommandType = CommandType.StoredProcedure
          cmSql.CommandTimeout = Azienda.CommandTimeout

          cmSql.Parameters.Add("ServiceId", SqlDbType.SmallInt)
          cmSql.Parameters("ServiceId").Direction = ParameterDirection.Input
          ' Example: TpDoc "OCL" passes 7, while "OFN" passes 8, so each family keeps its own
          ' recipients, subject and message template.
          cmSql.Parameters("ServiceId").Value = IIf(TpDoc = "OCL", ServiceOCLId, ServiceOFNId)

          Dim drSql As SqlClient.SqlDataReader
          drSql = cmSql.ExecuteReader()
          If drSql.Read Then
            MailTo = drSql("MailTo").ToString.Trim
            MailObj = drSql("MailObj").ToString.Trim
            MailMsg = drSql("MailMsg").ToString.Trim
            MailType = drSql("MailType").ToString.Trim
            ' MailType "S" later enables the stock-threshold filter for supplier orders, and
            ' MailExcel decides whether an Excel file is built and attached.
            MailExcel = drSql("MailExcel")
          End If

          drSql.Close()
        End Using
      End Using
      ' An empty recipient means the service is not configured for this company, so the jump skips
      ' the report entirely and no OK entry is logged.
      If MailTo = "" Then GoTo ExitSub

      ' Each column maps a query field name to a header, width and value type. The numeric
      ' quantity columns use the "Q:UM" format argument, and the RagSoc header switches between
      ' Cliente and Fornitore.
      Dim Rpt As New GoMailReport.GoMailReport
      Rpt.ConnectionString = m_ConnectionString
      Rpt.ConnectionStringExcelAdoDb = m_ConnectionExcelString
      Rpt.DataBaseName = Azienda.NomeDb
      Rpt.TableWidth = "100%"
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("YDoc", "N.ordine", "5%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "Ordine", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("DDoc", "Data", "5%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "Data", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", IIf(TpDoc = "OCL", "Cliente", "Fornitore"), "15%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", IIf(TpDoc = "OCL", "Cliente", "Fornitore"), False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("JDep", "Deposito", "3%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "Deposito", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesMarca", "Marca", "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "Marca", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("Ca", "Cod.articolo", "12%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "Codice", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesArt", "Descrizione", "15%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "Descrizione", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("Um", "UM", "2%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "UM", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("Qt", "Ordinato", "7%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True, "", "Ordinato", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtEvaso", "Evaso", "7%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True, "", "Evaso", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtResiduo", "Residuo", "7%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True, "", "Residuo", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtEsi", "Esistenza", "7%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True, "", "Esistenza", False, "", False, "", 0))
      ' With TpConsegna "S" the delivery date is shown as a week (VarWeek); any other value shows
      ' it as a date.
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("DConsegna", "Consegna", "5%", IIf(TpConsegna = "S", GoMailReport.GoMailReportColumn.eVarType.VarWeek, GoMailReport.GoMailReportColumn.eVarType.VarDate), "", False, "", "Consegna", False, "", False, "", 0))

      ' The [DATA] placeholder in the stored message template is replaced with today's date
      ' formatted by the report object.
      MailMsg = MailMsg.Replace("[DATA]", Rpt.GoDataToText(DOggi))

      Dim Query As String = ""
      ' SET DATEFIRST 1 is sent in the same batch, so any weekday or week arithmetic in the SQL
      ' functions treats Monday as day 1.
      Query += "SET DATEFIRST 1" & vbCrLf
      Query += "SELECT    DocTes.Anno," & vbCrLf
      Query += "          DocTes.JSeqDoc," & vbCrLf
      Query += "          DocTes.YDoc," & vbCrLf
      Query += "          DocTes.DDoc," & vbCrLf
      Query += "          DocTes.TpConto," & vbCrLf
      Query += "          DocTes.JConto," & vbCrLf
      Query += "          CliFor.RagSoc," & vbCrLf
      Query += "          DocTes.JValuta," & vbCrLf
      Query += "          DocRig.JDep," & vbCrLf
      Query += "          ISNULL(TabDesMar.DesTab, '') AS DesMarca," & vbCrLf
      Query += "          ISNULL(Articoli.Ca, '')      AS Ca," & vbCrLf
      Query += "          DocRig.DesArt," & vbCrLf
      Query += "          DocRig.Um," & vbCrLf
      Query += "          DocRig.Qt," & vbCrLf
      Query += "          DocRig.QtEvaso," & vbCrLf
      ' The remaining quantity is computed in SQL, so the report column QtResiduo needs no extra
      ' code. For example, Qt 10 and QtEvaso 4 give 6.
      Query += "          DocRig.Qt - DocRig.QtEvaso AS QtResiduo," & vbCrLf
      ' A missing stock row for the depot, article and variant shows as 0 in the report instead of
      ' NULL.
      Query += "          ISNULL(ArticoliContGen.QtEsi, 0) AS QtEsi," & vbCrLf
      Query += "          DocRig.DConsegna" & vbCrLf
      Query += "FROM      DocRig" & vbCrLf
      Query += "INNER     JOIN DocTes              ON  DocTes.DocId          = DocRig.DocId" & vbCrLf
      Query += "INNER     JOIN CliFor              ON  CliFor.TpConto        = DocTes.TpConto" & vbCrLf
      Query += "                                   AND CliFor.JConto         = DocTes.JConto" & vbCrLf
      ' The LEFT JOINs keep order rows that have no matching article or stock row; ISNULL above
      ' turns the article code and brand into empty strings.
      Query += "LEFT      JOIN Articoli            ON  Articoli.CaId         = DocRig.CaId" & vbCrLf
      Query += "LEFT      JOIN ArticoliContGen     ON  ArticoliContGen.JDep  = DocRig.JDep" & vbCrLf
      Query += "                                   AND ArticoliContGen.CaId  = DocRig.CaId" & vbCrLf
      Query += "                                   AND ArticoliContGen.VarId = DocRig.VarId" & vbCrLf
      Query += "LEFT      JOIN TabDes AS TabDesMar ON  TabDesMar.TpTab = 'MAR'" & vbCrLf
      Query += "                                   AND TabDesMar.JTab  = Articoli.Marca" & vbCrLf
      ' The ScorteDeposito join must be added under the same condition as the ScortaMin filter at
      ' the end. Otherwise the filter would refer to a table missing from the FROM clause.
      If TpDoc = "OFN" And ScorteDeposito = True And MailType = "S" Then
        Query += "INNER     JOIN ScorteDeposito  ON  ScorteDeposito.CaId = DocRig.CaId" & vbCrLf
        Query += "                               AND ScorteDeposito.JDep = DocRig.JDep" & vbCrLf
      End If
      ' TpDoc is concatenated into the SQL text, with any single quote doubled so the value stays
      ' inside the string literal.
      Query += "WHERE     DocRig.TpDoc      =  '" & TpDoc.Replace("'", "''") & "'" & vbCrLf
      ' Only rows still marked unfulfilled, with CaId of at least -3, belonging to accounts
      ' flagged for late-order mail, and having a nonzero delivery date are considered.
      Query += "AND       DocRig.Evaso      =  'N'" & vbCrLf
      Query += "AND       DocRig.CaId       >= -3" & vbCrLf
      Query += "AND       CliFor.MailOrdRit =  1" & vbCrLf
      Query += "AND       DocRig.DConsegna  <> 0" & vbCrLf
      ' When MailOrdRitNumAnt is 0, today must lie between the delivery date shifted back by
      ' MailOrdRitGgAnt and forward by MailOrdRitGgPos. For example, GgAnt 3 and GgPos 2 give the
      ' window from offset -3 to offset +2. All shifts go through dbo.GoDataConsegnaAdd.
      Query += "AND ((    CliFor.MailOrdRitNumAnt = 0 AND dbo.GoDataToConsegna(" & DOggi.ToString & ") BETWEEN dbo.GoDataConsegnaAdd(DocRig.DConsegna, -CliFor.MailOrdRitGgAnt) AND dbo.GoDataConsegnaAdd(DocRig.DConsegna,  CliFor.MailOrdRitGgPos))" & vbCrLf
      ' Second window: GgAnt 3 and NumAnt 2 give offsets -3 to -3+2-1 = -2, so the warning covers
      ' NumAnt slots starting GgAnt before delivery.
      Query += "OR (      CliFor.MailOrdRitGgAnt <> 0 AND dbo.GoDataToConsegna(" & DOggi.ToString & ") BETWEEN dbo.GoDataConsegnaAdd(DocRig.DConsegna, -CliFor.MailOrdRitGgAnt) AND dbo.GoDataConsegnaAdd(DocRig.DConsegna, -CliFor.MailOrdRitGgAnt+CliFor.MailOrdRitNumAnt-1))" & vbCrLf
      ' Third window: from the delivery date itself up to MailOrdRitGgPos after it. Any of the
      ' three OR branches matching keeps the row.
      Query += "OR (      CliFor.MailOrdRitGgAnt <> 0 AND dbo.GoDataToConsegna(" & DOggi.ToString & ") BETWEEN                       DocRig.DConsegna                           AND dbo.GoDataConsegnaAdd(DocRig.DConsegna,  CliFor.MailOrdRitGgPos)))" & vbCrLf
      If TpDoc = "OFN" And MailType = "S" Then
        If ScorteDeposito = True Then
          ' Supplier stock mail keeps only rows whose existing quantity is at or below the minimum
          ' stock, per depot when ScorteDeposito is set, or per article otherwise. Rows with no
          ' stock row have NULL QtEsi, fail the comparison and drop out.
          Query += "AND       ArticoliContGen.QtEsi <= ScorteDeposito.ScortaMin" & vbCrLf
        Else
          Query += "AND       ArticoliContGen.QtEsi <= Articoli.ScortaMin" & vbCrLf
        End If
      End If
      ' The sort by order date, then document number, then line number keeps each order's rows
      ' together in the mail table.
      Query += "ORDER BY DocRig.DDoc, DocTes.Anno, DocTes.JSeqDoc, DocTes.YDoc, DocRig.Riga"

      Dim MailPathExcel As String = ""
      Dim MailPathExcelTemplate As String = ""

      Rpt.Title = MailObj
      Rpt.Message = MailMsg
      Rpt.Query = Query
      ' Called after Title, Message and Query are assigned, because it runs the query built above
      ' into the HTML table.
      Rpt.ReportHtmlExecuteQuery()

      ' MailPathExcel stays empty when Excel output is off, and that empty path is what MailSend
      ' receives as the attachment.
      If MailExcel = True Then
        Dim AppPath As String = My.Application.Info.DirectoryPath
        ' The output and template workbooks are looked up in the application folder. The names
        ' depend on TpDoc: "OCL" uses the Customer files and anything else uses the Supplier
        ' files.
        MailPathExcel = Path.Combine(AppPath, IIf(TpDoc = "OCL", "CustomerOrders.xlsx", "SupplierOrders.xlsx"))
        MailPathExcelTemplate = Path.Combine(AppPath, IIf(TpDoc = "OCL", "CustomerOrdersTemplate.xlsx", "SupplierOrdersTemplate.xlsx"))
        Rpt.ReportExcelAdoDbExecuteQuery(MailPathExcel, MailPathExcelTemplate)
      End If

      ' The row count is converted to Boolean, so zero rows means no mail is sent and any nonzero
      ' count sends it.
      If Rpt.QueryHtmlRowsCount Then
        MailSend(Azienda, "", "", MailTo, "", "", MailObj, Rpt.HtmlText, MailPathExcel, "", 0)
      End If

      If m_Debug = True Then
        EventLog.WriteEntry("MailOrdiniInRitardoDiConsegna (" & Azienda.NomeDb & ") - OK")
      End If

    Catch ex As Exception
      ' The exception is logged with its message only and not rethrown, so the sub returns
      ' normally after a failure.
      EventLog.WriteEntry("MailOrdiniInRitardoDiConsegna (" & Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try

ExitSub:

  End Sub
#End Region

#Region "Mail commesse fuori budget"
  ''' <summary>
  ''' Compares, for each commessa with a nonzero budget, actual labour and cost totals from
  ''' sp_Commessa_Totali against that budget, and mails the ones that exceed it. Unlike the delivery
  ''' report, the table is built row by row in code.
  ''' </summary>
  Private Sub MailCommesseFuoriBudget(ByRef Azienda As GoAzienda)
    Try
      If m_Debug = True Then
        EventLog.WriteEntry("MailCommesseFuoriBudget (" & Azienda.NomeDb & ") - Start")
      End If

      '-----------------------------------------------------------
      '--Controllo commesse fuori budget e spedizione mail
      '-----------------------------------------------------------
      Dim ServiceId As Int16 = 11
      ' Esercizio and JValutaEuro keep 0 and "" if sp_Esercizi_KeyExt returns no row for today;
      ' those values are then passed to the totals procedure and to the decimal lookup.
      Dim DOggi As Integer = DateToGoData(Now)
      Dim Esercizio As Int16 = 0
      Dim JValutaEuro As String = ""

      Dim MailTo As String = ""
      Dim MailObj As String = ""
      Dim MailMsg As String = ""
      Dim JListino As String = ""
      Dim TpValMat As String = ""
      Dim TpValMan As String = ""

      ' Overwritten for every commessa in the loop, so each comparison uses only that commessa's
      ' totals.
      Dim ConsunMan As Decimal = Decimal.Zero
      Dim ConsunCosti As Decimal = Decimal.Zero

      '--Hostid utilizzato in sp_Commessa_Totali
      Dim Hostid As String = GetHostId(Azienda)

      Using ConnectionAzienda As New SqlConnection(Azienda.ConnectionStringAzienda)
        ConnectionAzienda.Open()

        Using cmSql As New SqlCommand("sp_Esercizi_KeyExt", ConnectionAzienda)
          cmSql.CommandType = CommandType.StoredProcedure
          cmSql.CommandTimeout = Azienda.CommandTimeout

          cmSql.Parameters.Add("DOggi", SqlDbType.Int)
          cmSql.Parameters("DOggi").Direction = ParameterDirection.Input
          cmSql.Parameters("DOggi").Value = DOggi

          Dim drSql As SqlClient.SqlDataReader
          drSql = cmSql.ExecuteReader()
          If drSql.Read Then
            Esercizio = drSql("Esercizio")
            JValutaEuro = drSql("JValuta").ToString.Trim
          End If

          drSql.Close()
        End Using

        Using cmSql As New SqlCommand("sp_MailService_Key", ConnectionAzienda)
          cmSql.CommandType = CommandType.StoredProcedure
          cmSql.CommandTimeout = Azienda.CommandTimeout

          cmSql.Parameters.Add("ServiceId", SqlDbType.SmallInt)
          cmSql.Parameters("ServiceId").Direction = ParameterDirection.Input
          ' Service 11 identifies this mail's recipients, subject, template, JListino and the
          ' TpValMat and TpValMan values passed to the totals procedure.
          cmSql.Parameters("ServiceId").Value = ServiceId

          Dim drSql As SqlClient.SqlDataReader
          drSql = cmSql.ExecuteReader()
          If drSql.Read Then
            MailTo = drSql("MailTo").ToString.Trim
            MailObj = drSql("MailObj").ToString.Trim
            MailMsg = drSql("MailMsg").ToString.Trim
            JListino = drSql("JListino").ToString.Trim
            TpValMat = drSql("TpValMat").ToString.Trim
            TpValMan = drSql("TpValMan").ToString.Trim
          End If

          drSql.Close()
        End Using
      End Using
      ' The same early exit as the delivery mail: no recipient means no report and no OK log
      ' entry.
      If MailTo = "" Then GoTo ExitSub

      Dim Rpt As New GoMailReport.GoMailReport
      ' The report object is created early so its GoDataToText can fill the [DATA] placeholder
      ' before Message is set.
      MailMsg = MailMsg.Replace("[DATA]", Rpt.GoDataToText(DOggi))

      Rpt.ConnectionString = m_ConnectionString
      Rpt.DataBaseName = Azienda.NomeDb

      Rpt.Title = MailObj
      Rpt.Message = MailMsg

      Rpt.TableWidth = "1200px"
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("YCommessa", "N.commessa", "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("DCommessa", "Data", "5%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesCommessa", "Descrizione", "25%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("ABudgetMan", "Budget manodopera", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "2", False, "", "", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("AConsunMan", "Consuntivo manodopera", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "2", False, "", "", False, "", False, "", 0))
      ' The two cost columns take their decimal count from GetDecimali for JValutaEuro, while the
      ' labour columns use the fixed format "2".
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("ABudgetCosti", "Budget costi", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, Rpt.GetDecimali("V", JValutaEuro), True, "", "", False, "", False, "", 0))
      Rpt.TableColumnAdd(New GoMailReport.GoMailReportColumn("AConsunCosti", "Consuntivo costi", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, Rpt.GetDecimali("V", JValutaEuro), True, "", "", False, "", False, "", 0))
      ' Opens the HTML table manually. ReportHtmlRow and ReportHtmlEnd must follow in that order
      ' before HtmlText is read.
      Rpt.ReportHtmlStart()

      Dim Query As String = ""

      Query += "SELECT    CommessaId," & vbCrLf
      Query += "          AnnoCommessa," & vbCrLf
      Query += "          JSeqCommessa," & vbCrLf
      Query += "          YCommessa," & vbCrLf
      Query += "          DCommessa," & vbCrLf
      Query += "          DesCommessa," & vbCrLf
      Query += "          ABudgetMan," & vbCrLf
      Query += "          ABudgetCosti" & vbCrLf
      Query += "FROM      Commesse" & vbCrLf
      ' Only commesse in state A or P that have at least one nonzero budget are read, because a
      ' zero budget is never compared below.
      Query += "WHERE (   Stato      =  'A' OR Stato        =  'P')" & vbCrLf
      Query += "AND (     ABudgetMan <> 0   OR ABudgetCosti <> 0)" & vbCrLf
      Query += "ORDER BY AnnoCommessa, JSeqCommessa, YCommessa"

      Using CnSqlAzienda As New SqlConnection(Azienda.ConnectionStringAzienda)
        CnSqlAzienda.Open()

        Using CmSql As New SqlCommand(Query, CnSqlAzienda)
          CmSql.CommandType = CommandType.Text
          CmSql.CommandTimeout = Azienda.CommandTimeout

          Dim DrSql As SqlClient.SqlDataReader
          DrSql = CmSql.ExecuteReader()

          '--Cicla commesse aperte
          While DrSql.Read

            ' A separate connection is opened for each commessa because DrSql keeps CnSqlAzienda
            ' busy. A SqlConnection without multiple active result sets accepts no second command
            ' while a reader is open.
            Using CnCommesse As New SqlConnection(Azienda.ConnectionStringAzienda)
              CnCommesse.Open()

              Using CmCommesse As New SqlCommand("sp_Commessa_Totali", CnCommesse)
                With CmCommesse
                  .CommandType = CommandType.StoredProcedure
                  .CommandTimeout = Azienda.CommandTimeout

                  '--Imposta i parametri della store
                  .Parameters.Add("HostId", SqlDbType.Char, 12)
                  .Parameters("HostId").Direction = ParameterDirection.Input
                  .Parameters("HostId").Value = Hostid

                  .Parameters.Add("CommessaId", SqlDbType.Int)
                  .Parameters("CommessaId").Direction = ParameterDirection.Input
                  .Parameters("CommessaId").Value = DrSql("CommessaId")

                  .Parameters.Add("Esercizio", SqlDbType.SmallInt)
                  .Parameters("Esercizio").Direction = ParameterDirection.Input
                  .Parameters("Esercizio").Value = Esercizio

                  .Parameters.Add("DRegIni", SqlDbType.Int)
                  .Parameters("DRegIni").Direction = ParameterDirection.Input
                  ' DRegIni 0 and DRegFin 99999999 are fixed bounds for the registration range,
                  ' and RicaricoMat and RicaricoMan are passed as 0.
                  .Parameters("DRegIni").Value = 0

                  .Parameters.Add("DRegFin", SqlDbType.Int)
                  .Parameters("DRegFin").Direction = ParameterDirection.Input
                  .Parameters("DRegFin").Value = 99999999

                  .Parameters.Add("JListino", SqlDbType.VarChar, 4)
                  .Parameters("JListino").Direction = ParameterDirection.Input
                  .Parameters("JListino").Value = JListino

                  .Parameters.Add("TpValMat", SqlDbType.Char, 3)
                  .Parameters("TpValMat").Direction = ParameterDirection.Input
                  .Parameters("TpValMat").Value = TpValMat

                  .Parameters.Add("TpValMan", SqlDbType.Char, 2)
                  .Parameters("TpValMan").Direction = ParameterDirection.Input
                  .Parameters("TpValMan").Value = TpValMan

                  .Parameters.Add("RicaricoMat", SqlDbType.Decimal)
                  .Parameters("RicaricoMat").Direction = ParameterDirection.Input
                  .Parameters("RicaricoMat").Precision = 18
                  .Parameters("RicaricoMat").Scale = 5
                  .Parameters("RicaricoMat").Value = 0

                  .Parameters.Add("RicaricoMan", SqlDbType.Decimal)
                  .Parameters("RicaricoMan").Direction = ParameterDirection.Input
                  .Parameters("RicaricoMan").Precision = 18
                  .Parameters("RicaricoMan").Scale = 5
                  .Parameters("RicaricoMan").Value = 0

                  .Parameters.Add("QtOre30", SqlDbType.Decimal)
                  ' Outputs are declared with precision 18 and scale 5 to match the Decimal values
                  ' the procedure returns.
                  .Parameters("QtOre30").Direction = ParameterDirection.Output
                  .Parameters("QtOre30").Precision = 18
                  .Parameters("QtOre30").Scale = 5

                  .Parameters.Add("ATotale09", SqlDbType.Decimal)
                  .Parameters("ATotale09").Direction = ParameterDirection.Output
                  .Parameters("ATotale09").Precision = 18
                  .Parameters("ATotale09").Scale = 5

                  .Parameters.Add("ATotale10", SqlDbType.Decimal)
                  .Parameters("ATotale10").Direction = ParameterDirection.Output
                  .Parameters("ATotale10").Precision = 18
                  .Parameters("ATotale10").Scale = 5

                  .Parameters.Add("ATotale20", SqlDbType.Decimal)
                  .Parameters("ATotale20").Direction = ParameterDirection.Output
                  .Parameters("ATotale20").Precision = 18
                  .Parameters("ATotale20").Scale = 5

                  .Parameters.Add("ATotale30", SqlDbType.Decimal)
                  .Parameters("ATotale30").Direction = ParameterDirection.Output
                  .Parameters("ATotale30").Precision = 18
                  .Parameters("ATotale30").Scale = 5

                  .Parameters.Add("ATotale40", SqlDbType.Decimal)
                  .Parameters("ATotale40").Direction = ParameterDirection.Output
                  .Parameters("ATotale40").Precision = 18
                  .Parameters("ATotale40").Scale = 5

                  .Parameters.Add("ATotale50", SqlDbType.Decimal)
                  .Parameters("ATotale50").Direction = ParameterDirection.Output
                  .Parameters("ATotale50").Precision = 18
                  .Parameters("ATotale50").Scale = 5

                  .Parameters.Add("ATotale90", SqlDbType.Decimal)
                  .Parameters("ATotale90").Direction = ParameterDirection.Output
                  .Parameters("ATotale90").Precision = 18
                  .Parameters("ATotale90").Scale = 5

                  .ExecuteNonQuery()

                  ' Labour actuals come from QtOre30 alone. Each output is converted to Decimal,
                  ' so a DBNull output would fail the conversion and end the run in the Catch
                  ' block.
                  ConsunMan = .Parameters("QtOre30").Value
                  ' Cost actuals sum ATotale10 through ATotale50. ATotale09 and ATotale90 are read
                  ' back but not included.
                  ConsunCosti = .Parameters("ATotale10").Value + .Parameters("ATotale20").Value + .Parameters("ATotale30").Value + .Parameters("ATotale40").Value + .Parameters("ATotale50").Value
                End With
              End Using
              CnCommesse.Close()
            End Using

            '--Spedice la mail di avvertimento solo se la commessa è fuori budget
            If (DrSql("ABudgetMan") <> 0 And ConsunMan > DrSql("ABudgetMan")) Or (DrSql("ABudgetCosti") <> 0 And ConsunCosti > DrSql("ABudgetCosti")) Then
              With Rpt
                ' The displayed number joins AnnoCommessa, JSeqCommessa and YCommessa with slashes
                ' into a single string column.
                .TableColumnValue("YCommessa") = DrSql("AnnoCommessa").ToString & "/" & DrSql("JSeqCommessa").ToString & "/" & DrSql("YCommessa").ToString
                .TableColumnValue("DCommessa") = DrSql("DCommessa")
                .TableColumnValue("DesCommessa") = DrSql("DesCommessa")
                .TableColumnValue("ABudgetMan") = DrSql("ABudgetMan")
                .TableColumnValue("AConsunMan") = ConsunMan
                .TableColumnValue("ABudgetCosti") = DrSql("ABudgetCosti")
                .TableColumnValue("AConsunCosti") = ConsunCosti
              End With
              ' Appends a row built from the TableColumnValue entries just set, so all seven
              ' values must be assigned before this call.
              Rpt.ReportHtmlRow("")
            End If
          End While

          DrSql.Close()

        End Using
      End Using

      ' Closes the table built since ReportHtmlStart; HtmlText is read only after this.
      Rpt.ReportHtmlEnd()

      ' As in the delivery mail, a zero count sends nothing. Here no Excel path is passed, so the
      ' mail has no attachment.
      If Rpt.QueryHtmlRowsCount Then
        MailSend(Azienda, "", "", MailTo, "", "", MailObj, Rpt.HtmlText, "", "", 0)
      End If

      If m_Debug = True Then
        EventLog.WriteEntry("MailCommesseFuoriBudget (" & Azienda.NomeDb & ") - OK")
      End If

    Catch ex As Exception
      ' The error is logged without rethrowing. A failure in any commessa's totals stops the whole
      ' loop, and no partial mail is sent.
      EventLog.WriteEntry("MailCommesseFuoriBudget (" & Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try

ExitSub:

  End Sub
#End Region

End Class
