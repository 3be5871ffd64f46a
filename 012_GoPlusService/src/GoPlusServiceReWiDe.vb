' Keeps a local company database and a remote registry web service in step, and checks that both
' hold the same stock. ReWiDeSync reads the service credentials once and runs sp_ReWiDeSync_Begin.
' It then pushes queued changes from the ReWiDeSync table step by step, committing each accepted
' batch through SyncCommit, and finally pulls products, documents, transport updates and
' parameters back through stored procedures. Each step builds a fresh proxy with ImpostaWs, loops
' until its source is empty, and hands its own errors to WriteError, which logs and mails them.
' MailControlloEsistenzePlusReWiDe stages both sides' stock under one HostId, mails the
' differences and clears the staging rows.
Imports System.Data.SqlClient

''' <summary>
''' An instance keeps only the three constructor values between calls. Every database access opens
''' its own short-lived connection from m_Azienda, so the public methods can be called again on the
''' same instance.
''' </summary>
Public Class GoPlusServiceReWiDe
  ''' <summary>
  ''' Supplies the connection strings, NomeDb for log and mail texts, and CommandTimeout, which
  ''' every method uses.
  ''' </summary>
  Private m_Azienda As GoAzienda
  ''' <summary>
  ''' When True, each sync step writes a start line and an end line to the log; errors are logged
  ''' whatever its value.
  ''' </summary>
  Private m_Debug As Boolean
  ''' <summary>
  ''' Typed as Object, so WriteEntry is bound at run time: any object that exposes
  ''' WriteEntry(String) will do, and Nothing turns logging off because WriteLogEntry then skips the
  ''' call.
  ''' </summary>
  Private m_MeEventLog As Object

  ''' <summary>
  ''' The ByRef parameters are never reassigned, so they only pass the values in; all three are
  ''' stored as given and used by every method.
  ''' </summary>
  Public Sub New(ByRef mAzienda As GoAzienda, mDebug As Boolean, ByRef mMeEventLog As Object)
    m_Azienda = mAzienda
    m_Debug = mDebug
    m_MeEventLog = mMeEventLog
  End Sub

  ''' <summary>
  ''' Runs one full cycle: credentials, the opening procedure, push steps, then pull steps. Only the
  ''' two opening database blocks sit outside any handler, so an exception there reaches the caller
  ''' and no step runs. Each later step catches its own errors, so a failing step does not stop the
  ''' ones after it, unless WriteError itself throws.
  ''' </summary>
  Public Sub ReWiDeSync()
    ' The five values stay empty if sp_ParamRwd_Key returns no row, and they are passed unchanged
    ' to every step below.
    Dim Url As String = ""
    Dim CodUtente As String = ""
    Dim PswUtente As String = ""
    Dim CodDominio As String = ""
    Dim CodAzienda As String = ""

    ' ***********************************************
    ' *** Legge il codice utente e la password
    ' *** di accesso al dominio ReWiDe
    ' ***********************************************
    Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
      SqlConnection.Open()
      Using SqlCommand As New SqlCommand("sp_ParamRwd_Key", SqlConnection)
        SqlCommand.CommandType = CommandType.StoredProcedure
        ' Only the first row of the procedure's result is read; any further rows are ignored.
        Dim SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
        If SqlDataReader.Read() Then
          Url = SqlDataReader("Url").ToString.Trim
          CodUtente = SqlDataReader("CodUtente").ToString.Trim
          PswUtente = SqlDataReader("PswUtente").ToString.Trim
          CodDominio = SqlDataReader("CodDominio").ToString.Trim
          CodAzienda = SqlDataReader("CodAzienda").ToString.Trim
        End If
        SqlDataReader.Close()
      End Using
    End Using

    ' ***********************************************
    ' *** Eventuali storni di registrazioni ReWiDeSync non andate
    ' *** a buon fine
    ' ***********************************************
    Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
      SqlConnection.Open()
      ' It runs on its own connection before any push step, so every step below reads the queue as
      ' this procedure leaves it.
      Using SqlCommand As New SqlCommand("sp_ReWiDeSync_Begin", SqlConnection)
        SqlCommand.CommandType = CommandType.StoredProcedure
        ' No timeout is set on this command, so SqlCommand's default of 30 seconds applies. The
        ' staging procedures in the stock check use m_Azienda.CommandTimeout instead.
        SqlCommand.ExecuteNonQuery()
      End Using
    End Using

    ' ***********************************************
    ' *** Aggiunte causali di magazzino
    ' ***********************************************
    SyncReWiDeInsCausaliMaga(Url, CodUtente, PswUtente, CodDominio, CodAzienda)

    ' ***********************************************
    ' *** Aggiunta soggetti
    ' ***********************************************
    SyncReWiDeInsSoggetti(Url, CodUtente, PswUtente, CodDominio, CodAzienda)

    ' ***********************************************
    ' *** Aggiunta trasportatori
    ' ***********************************************
    SyncReWiDeInsTrasportatori(Url, CodUtente, PswUtente, CodDominio, CodAzienda)

    ' ***********************************************
    ' *** Aggiunta prodotti
    ' ***********************************************
    SyncReWiDeInsProdotti(Url, CodUtente, PswUtente, CodDominio, CodAzienda)

    ' ***********************************************
    ' *** Aggiunta movimenti magazzino
    ' ***********************************************
    SyncReWiDeInsDoc(Url, CodUtente, PswUtente, CodDominio, CodAzienda)
    ' Deletions are sent only after the insert step has drained its queue, whatever the queue
    ' order of the entries.
    SyncReWiDeDelDoc(Url, CodUtente, PswUtente, CodDominio, CodAzienda)

    ' ***********************************************
    ' *** Aggiunta mvv
    ' ***********************************************
    SyncReWiDeInsMvv(Url, CodUtente, PswUtente, CodDominio, CodAzienda)
    ' Transport documents follow the same order as documents: inserts first, then deletions, then
    ' the entries that SyncReWiDeTraMvv reads.
    SyncReWiDeDelMvv(Url, CodUtente, PswUtente, CodDominio, CodAzienda)
    ' Both this step and the delete step before it send at most ten entries per pass, ordered by
    ' document id.
    SyncReWiDeTraMvv(Url, CodUtente, PswUtente, CodDominio, CodAzienda)

    ' ***********************************************
    ' *** Legge da WebService PLUS i movimenti validi
    ' ***********************************************
    SyncPlusInsProdotti(Url, CodUtente, PswUtente, CodDominio, CodAzienda)
    ' Pull steps start only after every push step has ended. Documents are pulled only after the
    ' product pull has finished, so sp_Doc_ReWiDeIns runs once sp_Articoli_ReWiDeInsV2 has applied
    ' every product fetched in this cycle.
    SyncPlusInsDoc(Url, CodUtente, PswUtente, CodDominio, CodAzienda)
    ' Deletions fetched from the service are applied after the pulled insertions of the same
    ' cycle.
    SyncPlusDelDoc(Url, CodUtente, PswUtente, CodDominio, CodAzienda)
    SyncPlusUpdMvv(Url, CodUtente, PswUtente, CodDominio, CodAzienda)
    ' Parameters are pulled last; the credentials used in this cycle were read at its start and
    ' are not read again here.
    SyncPlusParamRwd(Url, CodUtente, PswUtente, CodDominio, CodAzienda)

  End Sub

  ''' <summary>
  ''' Compares the stock held locally with the stock the service reports for today and mails the
  ''' result to MailTo. [DATA] in MailObj and MailMsg is replaced by the date text. Errors go only
  ''' to the event log and are not mailed, unlike those of the sync steps.
  ''' </summary>
  Public Sub MailControlloEsistenzePlusReWiDe(MailTo As String, MailObj As String, MailMsg As String)
    Try

      Dim Url As String = ""
      Dim CodUtente As String = ""
      Dim PswUtente As String = ""
      Dim CodDominio As String = ""
      Dim CodAzienda As String = ""
      ' Now is read once, so sp_GiacenzeReWiDe_Crea, the PlusGiacenze call and the mail texts all
      ' refer to the same date, even if the run crosses midnight.
      Dim DEsi As Integer = DateToGoData(Now)

      ' HostId keys every staging row in GiacenzeReWiDe for this run. It is passed to the create,
      ' insert, process and delete procedures and filters the report query, so staging rows under
      ' another HostId are neither read nor removed.
      Dim HostId As String = GetHostId(m_Azienda)

      ' ***********************************************
      ' *** Legge il codice utente e la password
      ' *** di accesso al dominio ReWiDe
      ' ***********************************************
      Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
        SqlConnection.Open()
        Using SqlCommand As New SqlCommand("sp_ParamRwd_Key", SqlConnection)
          SqlCommand.CommandType = CommandType.StoredProcedure
          ' The credential read is the same as in ReWiDeSync. Here the connection stays open and
          ' is reused for sp_GiacenzeReWiDe_Crea.
          Dim SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
          If SqlDataReader.Read() Then
            Url = SqlDataReader("Url").ToString.Trim
            CodUtente = SqlDataReader("CodUtente").ToString.Trim
            PswUtente = SqlDataReader("PswUtente").ToString.Trim
            CodDominio = SqlDataReader("CodDominio").ToString.Trim
            CodAzienda = SqlDataReader("CodAzienda").ToString.Trim
          End If
          SqlDataReader.Close()
        End Using

        ' The first stage covers the local stock for HostId and date DEsi, with
        ' m_Azienda.CommandTimeout as its limit. The remote rows and sp_GiacenzeReWiDe_Elabora
        ' come after it under the same HostId.
        Using SqlCommand As New SqlCommand("sp_GiacenzeReWiDe_Crea", SqlConnection)
          SqlCommand.CommandType = CommandType.StoredProcedure
          SqlCommand.CommandTimeout = m_Azienda.CommandTimeout

          With SqlCommand
            ' HostId goes as char(12); because of the size given to SqlParameter, a longer value
            ' would be cut to 12 characters.
            .Parameters.Add("HostId", SqlDbType.Char, 12)
            .Parameters("HostId").Direction = ParameterDirection.Input
            .Parameters("HostId").Value = HostId

            .Parameters.Add("DEsi", SqlDbType.Int)
            .Parameters("DEsi").Direction = ParameterDirection.Input
            .Parameters("DEsi").Value = DEsi

            .ExecuteNonQuery()
          End With
        End Using
      End Using

      ' *****************************
      ' **** Imposta web service
      ' *****************************
      Dim ReWiDeWs As New ReWiDe.ReWiDeWs
      ImpostaWs(ReWiDeWs, Url)

      ' One call returns the service's stock for DEsi. The loop below reads the columns CodICQRF,
      ' CodProdotto, UmMaga and QtMagaEsi from it by name.
      Dim dt As DataTable = ReWiDeWs.PlusGiacenze(CodUtente, PswUtente, CodDominio, CodAzienda, DEsi)
      ' An empty answer ends the method here. No mail is sent and sp_GiacenzeReWiDe_Del does not
      ' run, so the rows staged by sp_GiacenzeReWiDe_Crea for this HostId remain.
      If dt.Rows.Count = 0 Then
        Exit Sub
      End If

      Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
        SqlConnection.Open()

        ' One command runs per remote row, all on one connection and with no transaction. A
        ' failure part way leaves the earlier rows staged, and the exception then skips
        ' processing, the mail and cleanup.
        For Each dr As DataRow In dt.Rows
          Using SqlCommand As New SqlCommand("sp_GiacenzeReWiDe_Ins", SqlConnection)
            SqlCommand.CommandType = CommandType.StoredProcedure

            With SqlCommand
              .Parameters.Add("HostId", SqlDbType.Char, 12)
              .Parameters("HostId").Direction = ParameterDirection.Input
              .Parameters("HostId").Value = HostId

              ' The remote columns are renamed on the way in: CodProdotto becomes Ca, UmMaga
              ' becomes Um and QtMagaEsi becomes QtEsi. String values longer than the declared
              ' sizes are cut to them by SqlParameter, so a 10-character code arrives as its first
              ' 8 characters.
              .Parameters.Add("CodICQRF", SqlDbType.VarChar, 8)
              .Parameters("CodICQRF").Direction = ParameterDirection.Input
              .Parameters("CodICQRF").Value = dr("CodICQRF")

              .Parameters.Add("Ca", SqlDbType.VarChar, 30)
              .Parameters("Ca").Direction = ParameterDirection.Input
              .Parameters("Ca").Value = dr("CodProdotto")

              .Parameters.Add("Um", SqlDbType.VarChar, 3)
              .Parameters("Um").Direction = ParameterDirection.Input
              .Parameters("Um").Value = dr("UmMaga")

              ' Quantities travel as decimal(18,5): up to 13 digits before the point and 5 after.
              .Parameters.Add("QtEsi", SqlDbType.Decimal)
              .Parameters("QtEsi").Direction = ParameterDirection.Input
              .Parameters("QtEsi").Precision = 18
              .Parameters("QtEsi").Scale = 5
              .Parameters("QtEsi").Value = dr("QtMagaEsi")

              .ExecuteNonQuery()

            End With
          End Using
        Next

        ' This runs only after every remote row is staged. The report query below then reads
        ' QtEsiPlus and QtEsiReWiDe from GiacenzeReWiDe for this HostId.
        Using SqlCommand As New SqlCommand("sp_GiacenzeReWiDe_Elabora", SqlConnection)
          SqlCommand.CommandType = CommandType.StoredProcedure

          With SqlCommand
            .Parameters.Add("HostId", SqlDbType.Char, 12)
            .Parameters("HostId").Direction = ParameterDirection.Input
            .Parameters("HostId").Value = HostId

            .ExecuteNonQuery()

          End With
        End Using
      End Using

      ' *********************************************
      ' *** Reporting del controllo delle giacenze ***
      ' *********************************************
      Dim MailReport As New GoMailReport.GoMailReport
      ' The subject and the message get the same formatted date, so both show the day of the
      ' check.
      MailObj = MailObj.Replace("[DATA]", MailReport.GoDataToText(DEsi))
      MailMsg = MailMsg.Replace("[DATA]", MailReport.GoDataToText(DEsi))

      Dim Query As String
      ' *** Crea record per il report
      Query = ""
      Query += "SELECT * "
      Query += "FROM   GiacenzeReWiDe "
      Query += "WHERE  HostId = '" & HostId & "' "
      ' Only items whose two quantities differ are listed, ordered by depot description and then
      ' by article code. Items that agree never appear, so an empty result means every staged item
      ' agrees for this HostId.
      Query += "AND    QtEsiPlus <> QtEsiReWiDe "
      Query += "ORDER BY DesDep, Ca"

      ' The report reads through ConnectionString plus DataBaseName, not through the
      ' ConnectionStringAzienda used everywhere else in this class.
      MailReport.ConnectionString = m_Azienda.ConnectionString
      MailReport.DataBaseName = m_Azienda.NomeDb
      MailReport.Title = MailObj
      MailReport.Message = MailMsg
      MailReport.TableWidth = "1500px"
      MailReport.TableTitleBackColor = "#5c9ea4"
      MailReport.TableRowBackColor = "#fef8e2"
      ' The seven column widths add up to 100% (15+5+15+30+5+15+15) of the 1500px table. Only the
      ' two quantity columns are numeric, and they share the same format arguments.
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesDep", "Deposito", "15%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("CodICQRF", "Codice ICQRF", "5%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Ca", "Codice articolo", "15%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesArt", "Descrizione articolo", "30%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Um", "UM", "5%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtEsiPlus", "Esistenza PLUS", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True, "", "Ordinato", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("QtEsiReWiDe", "Esistenza REWIDE", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "Q:UM", True, "", "Ordinato", False, "", False, "", 0))
      MailReport.Query = Query

      ' The test below depends on QueryHtmlRowsCount, read after this call has run the query and
      ' built HtmlText.
      Call MailReport.ReportHtmlExecuteQuery()

      ' When there are differences, the mail body is the HTML table; when there are none, a fixed
      ' heading is sent instead. Either way one MailSend call is made on every run that reaches
      ' this point.
      If MailReport.QueryHtmlRowsCount <> 0 Then
        GoPlusServiceModule.MailSend(m_Azienda, "", "", MailTo, "", "", MailObj, MailReport.HtmlText, "", "", 0)
      Else
        GoPlusServiceModule.MailSend(m_Azienda, "", "", MailTo, "", "", MailObj, "<h3>TUTTE LE GIACENZE SONO ALLINEATE TRA I SISTEMI PLUS E REWIDE</h3>", "", "", 0)
      End If

      ' This removes the run's staging rows on a new connection after the mail. It is skipped when
      ' the method ends early or an exception is thrown before it.
      Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
        SqlConnection.Open()
        Using SqlCommand As New SqlCommand("sp_GiacenzeReWiDe_Del", SqlConnection)
          SqlCommand.CommandType = CommandType.StoredProcedure
          SqlCommand.CommandTimeout = m_Azienda.CommandTimeout

          With SqlCommand
            .Parameters.Add("HostId", SqlDbType.Char, 12)
            .Parameters("HostId").Direction = ParameterDirection.Input
            .Parameters("HostId").Value = HostId

            .ExecuteNonQuery()

          End With
        End Using
      End Using

    Catch ex As Exception
      ' Errors here are only written to the event log; they do not go through WriteError, so no
      ' mail is sent.
      WriteLogEntry("MailControlloEsistenzePlusReWiDe (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try

  End Sub

#Region "Private Sub"

  ''' <summary>
  ''' Sends new warehouse causals to the registry and commits their queue entries. It repeats until
  ''' the query returns no rows or the registry refuses the credentials.
  ''' </summary>
  Private Sub SyncReWiDeInsCausaliMaga(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeInsCausaliMaga (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' ***********************************************
        ' *** Legge da ReWiDeSync
        ' ***********************************************
        Dim ReWiDeSync As New DataTable("CausaliMaga")
        ' A new table is built on each pass, so rows committed in one pass are not carried into
        ' the next. Its column names must match the query aliases and the names passed to
        ' TableSetRow below.
        With ReWiDeSync
          .Columns.Add(New DataColumn("SyncId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("JTab", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("DesTab", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("JOpeRwd1", Type.GetType("System.String")))
        End With

        ' Each pass opens and closes its own connection before calling the service, so no
        ' connection is held during the remote call, which may last up to ten minutes.
        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          Dim Sql As String = ""
          Sql += "SELECT    ReWiDeSync.SyncId," & vbCrLf
          Sql += "          TabDes.JTab," & vbCrLf
          Sql += "          TabDes.DesTab," & vbCrLf
          Sql += "          CauMagazzino.JOpeRwd1" & vbCrLf
          Sql += "FROM      ReWiDeSync" & vbCrLf
          Sql += "INNER     JOIN TabDes" & vbCrLf
          Sql += "On        TabDes.TpTab = 'CMA'" & vbCrLf
          Sql += "INNER     JOIN CauMagazzino" & vbCrLf
          Sql += "ON        CauMagazzino.JTab = TabDes.JTab" & vbCrLf
          ' Only insert entries of type 'M' are read, and causals whose ReWiDeNo is not 0 are left
          ' out of the rows sent.
          Sql += "WHERE     ReWiDeSync.OpItem     = 'I'" & vbCrLf
          Sql += "AND       ReWiDeSync.TpItem     = 'M'" & vbCrLf
          Sql += "AND       CauMagazzino.ReWiDeNo = 0" & vbCrLf
          ' Unlike the other insert steps, this query has no TOP, so one pass sends every matching
          ' entry at once.
          Sql += "ORDER BY ReWiDeSync.SyncId"

          Using SqlCommand As New SqlCommand(Sql, SqlConnection)
            SqlCommand.CommandType = CommandType.Text
            Dim sqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()

            While sqlDataReader.Read
              Dim dr As DataRow = ReWiDeSync.NewRow
              GoPlusServiceModule.TableSetRow(dr, sqlDataReader, "SyncId", "JTab", "DesTab", "JOpeRwd1")
              ReWiDeSync.Rows.Add(dr)
            End While
            sqlDataReader.Close()

          End Using
        End Using

        ' ***********************************************
        ' *** Se non vi sono dati da aggiornare esce
        ' ***********************************************
        If ReWiDeSync.Rows.Count = 0 Then Exit Do

        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ' Each pass gets a new proxy, and ImpostaWs sets the process-wide TLS protocol again each
        ' time.
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Invoca web service ReWiDe
        ' *****************************
        If ReWiDeWs.ReWiDeInsCausaliMaga(CodUtente, PswUtente, CodDominio, CodAzienda, ReWiDeSync) Then
          ' The call returns True when authentication fails. The rows are then not committed and
          ' the step ends, so the next run sends the same batch again.
          WriteLogEntry("ReWiDeSyncReWiDeInsCausaliMaga (" & m_Azienda.NomeDb & ") - Errore autenticazione - Url: " & Url & " - Azienda: " & CodAzienda & " - Utente: " & CodUtente)
          Exit Do
        Else
          ' The loop repeats after each commit. It ends only once sp_ReWiDeSync_Commit has taken
          ' the sent entries out of what the query matches; otherwise the same rows would be read
          ' and sent again on every pass.
          SyncCommit(ReWiDeSync)
        End If
      Loop
    Catch ex As Exception
      ' WriteError logs and mails the message. The step then ends and ReWiDeSync moves on to the
      ' next step; entries not yet committed stay in the queue for a later cycle.
      WriteError("ReWiDeSyncReWiDeInsCausaliMaga (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeInsCausaliMaga (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Sends queued CliFor records and their Recapiti rows in batches. Main records and address
  ''' records come from two separate queries into one table, and each batch is committed only after
  ''' the service accepts the credentials.
  ''' </summary>
  Private Sub SyncReWiDeInsSoggetti(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeInsSoggetti (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' ***********************************************
        ' *** Legge da ReWiDeSync
        ' ***********************************************
        Dim ReWiDeSync As New DataTable("Soggetti")
        With ReWiDeSync
          .Columns.Add(New DataColumn("SyncId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("TpConto", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("JConto", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("JRecapito", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("RagSoc", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("RagSup", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Nome", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Cognome", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Indirizzo", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Cap", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodProvincia", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodComune", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodNazione", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodFiscale", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("PartitaIva", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("PersFisica", Type.GetType("System.Boolean")))
          .Columns.Add(New DataColumn("Intra", Type.GetType("System.Boolean")))
          .Columns.Add(New DataColumn("SoggettoEstero", Type.GetType("System.Boolean")))
        End With

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          Dim Sql As String = ""
          ' Each of the two queries takes at most 30 entries, so one pass sends up to 60 rows: up
          ' to 30 main records, then up to 30 address records.
          Sql += "SELECT    TOP 30" & vbCrLf
          Sql += "          ReWiDeSync.SyncId," & vbCrLf
          Sql += "          CliFor.TpConto," & vbCrLf
          Sql += "          CliFor.JConto," & vbCrLf
          ' Main records carry JRecapito 0 so that they share the column layout of the address
          ' rows read by the second query.
          Sql += "          0 AS JRecapito," & vbCrLf
          Sql += "          CliFor.RagSoc," & vbCrLf
          Sql += "          CliFor.RagSup," & vbCrLf
          Sql += "          CliFor.Nome," & vbCrLf
          Sql += "          CliFor.Cognome," & vbCrLf
          Sql += "          CliFor.Indirizzo," & vbCrLf
          Sql += "          CliFor.Cap," & vbCrLf
          Sql += "          CliFor.CodProvincia," & vbCrLf
          Sql += "          CliFor.CodComune," & vbCrLf
          Sql += "          CliFor.CodNazione," & vbCrLf
          Sql += "          CliFor.CodFiscale," & vbCrLf
          Sql += "          CliFor.PartitaIva," & vbCrLf
          Sql += "          CliFor.PersFisica," & vbCrLf
          Sql += "          CliFor.Intra," & vbCrLf
          Sql += "          CliFor.SoggettoEstero" & vbCrLf
          Sql += "FROM      ReWiDeSync" & vbCrLf
          Sql += "INNER     JOIN CliFor" & vbCrLf
          ' The queue's TpItem doubles as the account type: an entry with TpItem 'C' joins the
          ' CliFor row with TpConto 'C', and IdItem gives JConto.
          Sql += "ON        CliFor.TpConto = ReWiDeSync.TpItem" & vbCrLf
          Sql += "AND       CliFor.JConto  = ReWiDeSync.IdItem" & vbCrLf
          Sql += "WHERE     ReWiDeSync.OpItem    = 'I'" & vbCrLf
          Sql += "AND (     ReWiDeSync.TpItem    = 'C'" & vbCrLf
          Sql += "OR        ReWiDeSync.TpItem    = 'F')" & vbCrLf
          ' An IdSubItem of 0 marks an entry for the main record. Any other value names a Recapiti
          ' row, and the second query reads those entries.
          Sql += "AND       ReWiDeSync.IdSubItem = 0" & vbCrLf
          Sql += "ORDER BY ReWiDeSync.SyncId"

          Using SqlCommand As New SqlCommand(Sql, SqlConnection)
            SqlCommand.CommandType = CommandType.Text
            Dim sqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()

            While sqlDataReader.Read
              Dim dr As DataRow = ReWiDeSync.NewRow
              GoPlusServiceModule.TableSetRow(dr, sqlDataReader, "SyncId", "TpConto", "JConto", "JRecapito", "RagSoc", "RagSup", "Nome", "Cognome", "Indirizzo", "Cap", "CodProvincia", "CodComune", "CodNazione", "CodFiscale", "PartitaIva", "PersFisica", "Intra", "SoggettoEstero")
              ReWiDeSync.Rows.Add(dr)
            End While
            sqlDataReader.Close()
          End Using


          ' The second query reuses the open connection and appends to the same table, so in a
          ' batch the main records come before the address records, whatever their SyncIds.
          Sql = ""
          Sql += "SELECT    TOP 30" & vbCrLf
          Sql += "          ReWiDeSync.SyncId," & vbCrLf
          Sql += "          Recapiti.TpConto," & vbCrLf
          Sql += "          Recapiti.JConto," & vbCrLf
          Sql += "          Recapiti.JRecapito," & vbCrLf
          Sql += "          Recapiti.RagSoc," & vbCrLf
          Sql += "          Recapiti.RagSup," & vbCrLf
          Sql += "          Recapiti.Nome," & vbCrLf
          Sql += "          Recapiti.Cognome," & vbCrLf
          Sql += "          Recapiti.Indirizzo," & vbCrLf
          Sql += "          Recapiti.Cap," & vbCrLf
          Sql += "          Recapiti.CodProvincia," & vbCrLf
          Sql += "          Recapiti.CodComune," & vbCrLf
          Sql += "          Recapiti.CodNazione," & vbCrLf
          Sql += "          Recapiti.CodFiscale," & vbCrLf
          Sql += "          Recapiti.PartitaIva," & vbCrLf
          Sql += "          Recapiti.PersFisica," & vbCrLf
          Sql += "          Recapiti.Intra," & vbCrLf
          Sql += "          Recapiti.SoggettoEstero" & vbCrLf
          Sql += "FROM      ReWiDeSync" & vbCrLf
          Sql += "INNER     JOIN Recapiti" & vbCrLf
          Sql += "ON        Recapiti.TpConto   = ReWiDeSync.TpItem" & vbCrLf
          Sql += "AND       Recapiti.JConto    = ReWiDeSync.IdItem" & vbCrLf
          Sql += "AND       Recapiti.JRecapito = ReWiDeSync.IdSubItem" & vbCrLf
          ' The extra join to CliFor means an address entry is read only while its main record
          ' still exists.
          Sql += "INNER     JOIN CliFor" & vbCrLf
          Sql += "ON        CliFor.TpConto = Recapiti.TpConto" & vbCrLf
          Sql += "AND       CliFor.JConto  = Recapiti.JConto" & vbCrLf
          Sql += "WHERE     ReWiDeSync.OpItem    =  'I'" & vbCrLf
          Sql += "AND (     ReWiDeSync.TpItem    =  'C'" & vbCrLf
          Sql += "OR        ReWiDeSync.TpItem    =  'F')" & vbCrLf
          Sql += "AND       ReWiDeSync.IdSubItem <> 0" & vbCrLf
          Sql += "ORDER BY ReWiDeSync.SyncId"

          Using SqlCommand As New SqlCommand(Sql, SqlConnection)
            SqlCommand.CommandType = CommandType.Text
            Dim sqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()

            While sqlDataReader.Read
              Dim dr As DataRow = ReWiDeSync.NewRow
              GoPlusServiceModule.TableSetRow(dr, sqlDataReader, "SyncId", "TpConto", "JConto", "JRecapito", "RagSoc", "RagSup", "Nome", "Cognome", "Indirizzo", "Cap", "CodProvincia", "CodComune", "CodNazione", "CodFiscale", "PartitaIva", "PersFisica", "Intra", "SoggettoEstero")
              ReWiDeSync.Rows.Add(dr)
            End While
            sqlDataReader.Close()

          End Using
        End Using

        ' ***********************************************
        ' *** Se non vi sono dati da aggiornare esce
        ' ***********************************************
        If ReWiDeSync.Rows.Count = 0 Then Exit Do

        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Invoca web service ReWiDe
        ' *****************************
        If ReWiDeWs.ReWiDeInsSoggetti(CodUtente, PswUtente, CodDominio, CodAzienda, ReWiDeSync) Then
          WriteLogEntry("ReWiDeSyncReWiDeInsSoggetti (" & m_Azienda.NomeDb & ") - Errore autenticazione - Url: " & Url & " - Azienda: " & CodAzienda & " - Utente: " & CodUtente)
          Exit Do
        Else

          ' All rows from both queries are committed together, after a single call the service
          ' accepted.
          SyncCommit(ReWiDeSync)
        End If
      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncReWiDeInsSoggetti (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSync (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Sends queued 'T' entries as CliFor records, at most 30 per pass, matching the queue's IdItem
  ''' to JConto.
  ''' </summary>
  Private Sub SyncReWiDeInsTrasportatori(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeInsTrasportatori (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' ***********************************************
        ' *** Legge da ReWiDeSync
        ' ***********************************************
        Dim ReWiDeSync As New DataTable("Trasportatori")
        With ReWiDeSync
          .Columns.Add(New DataColumn("SyncId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("JConto", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("RagSoc", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("RagSup", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Nome", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Cognome", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Indirizzo", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Cap", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodProvincia", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodComune", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodNazione", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodFiscale", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("PartitaIva", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("PersFisica", Type.GetType("System.Boolean")))
          .Columns.Add(New DataColumn("Intra", Type.GetType("System.Boolean")))
          .Columns.Add(New DataColumn("SoggettoEstero", Type.GetType("System.Boolean")))
        End With

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          Dim Sql As String = ""
          Sql += "SELECT    TOP 30" & vbCrLf
          Sql += "          ReWiDeSync.SyncId," & vbCrLf
          Sql += "          CliFor.JConto," & vbCrLf
          Sql += "          CliFor.RagSoc," & vbCrLf
          Sql += "          CliFor.RagSup," & vbCrLf
          Sql += "          CliFor.Nome," & vbCrLf
          Sql += "          CliFor.Cognome," & vbCrLf
          Sql += "          CliFor.Indirizzo," & vbCrLf
          Sql += "          CliFor.Cap," & vbCrLf
          Sql += "          CliFor.CodProvincia," & vbCrLf
          Sql += "          CliFor.CodComune," & vbCrLf
          Sql += "          CliFor.CodNazione," & vbCrLf
          Sql += "          CliFor.CodFiscale," & vbCrLf
          Sql += "          CliFor.PartitaIva," & vbCrLf
          Sql += "          CliFor.PersFisica," & vbCrLf
          Sql += "          CliFor.Intra," & vbCrLf
          Sql += "          CliFor.SoggettoEstero" & vbCrLf
          Sql += "FROM      ReWiDeSync" & vbCrLf
          Sql += "INNER     JOIN CliFor" & vbCrLf
          ' TpConto is fixed to 'F' here rather than taken from the queue, whose TpItem is 'T' for
          ' these entries.
          Sql += "ON        CliFor.TpConto = 'F'" & vbCrLf
          Sql += "AND       CliFor.JConto  = ReWiDeSync.IdItem" & vbCrLf
          Sql += "WHERE     ReWiDeSync.OpItem    = 'I'" & vbCrLf
          Sql += "AND       ReWiDeSync.TpItem    = 'T'" & vbCrLf
          Sql += "AND       ReWiDeSync.IdSubItem = 0" & vbCrLf
          Sql += "ORDER BY ReWiDeSync.SyncId"

          Using SqlCommand As New SqlCommand(Sql, SqlConnection)
            SqlCommand.CommandType = CommandType.Text
            Dim sqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()

            While sqlDataReader.Read
              Dim dr As DataRow = ReWiDeSync.NewRow
              GoPlusServiceModule.TableSetRow(dr, sqlDataReader, "SyncId", "JConto", "RagSoc", "RagSup", "Nome", "Cognome", "Indirizzo", "Cap", "CodProvincia", "CodComune", "CodNazione", "CodFiscale", "PartitaIva", "PersFisica", "Intra", "SoggettoEstero")
              ReWiDeSync.Rows.Add(dr)
            End While
            sqlDataReader.Close()

          End Using
        End Using

        ' ***********************************************
        ' *** Se non vi sono dati da aggiornare esce
        ' ***********************************************
        If ReWiDeSync.Rows.Count = 0 Then Exit Do

        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Invoca web service ReWiDe
        ' *****************************
        If ReWiDeWs.ReWiDeInsTrasportatori(CodUtente, PswUtente, CodDominio, CodAzienda, ReWiDeSync) Then
          WriteLogEntry("ReWiDeSyncReWiDeInsTrasportatori (" & m_Azienda.NomeDb & ") - Errore autenticazione - Url: " & Url & " - Azienda: " & CodAzienda & " - Utente: " & CodUtente)
          Exit Do
        Else

          SyncCommit(ReWiDeSync)
        End If
      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncReWiDeInsTrasportatori (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSync (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Sends queued articles with TpItem 'A' in batches of at most 30, leaving out articles whose
  ''' ReWiDeNo is not 0.
  ''' </summary>
  Private Sub SyncReWiDeInsProdotti(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeInsProdotti (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' ***********************************************
        ' *** Legge da ReWiDeSync
        ' ***********************************************
        Dim ReWiDeSync As New DataTable("Prodotti")
        With ReWiDeSync
          .Columns.Add(New DataColumn("SyncId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("Ca", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("DesArt", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("DesSup", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodCategoria", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodClassificazione", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodStatoFisico", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodCapacita", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodColore", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Annata", Type.GetType("System.Int16")))
          .Columns.Add(New DataColumn("CodZonaViticola", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodDopIgp", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodPraticaEno", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("AttoCert", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("NCertificato", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("DCertificato", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("Lotti", Type.GetType("System.Boolean")))
          .Columns.Add(New DataColumn("Gradazione", Type.GetType("System.Decimal")))
        End With

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          Dim Sql As String = ""
          Sql += "SELECT    TOP 30" & vbCrLf
          Sql += "          ReWiDeSync.SyncId," & vbCrLf
          Sql += "          Articoli.Ca," & vbCrLf
          Sql += "          Articoli.DesArt," & vbCrLf
          Sql += "          Articoli.DesSup," & vbCrLf
          Sql += "          Articoli.CodCategoria," & vbCrLf
          Sql += "          Articoli.CodClassificazione," & vbCrLf
          Sql += "          Articoli.CodStatoFisico," & vbCrLf
          Sql += "          Articoli.CodCapacita," & vbCrLf
          Sql += "          Articoli.Gradazione," & vbCrLf
          Sql += "          Articoli.CodColore," & vbCrLf
          Sql += "          Articoli.Annata," & vbCrLf
          Sql += "          Articoli.CodZonaViticola," & vbCrLf
          Sql += "          Articoli.CodDopIgp," & vbCrLf
          Sql += "          Articoli.CodPraticaEno," & vbCrLf
          Sql += "          Articoli.AttoCert," & vbCrLf
          Sql += "          Articoli.NCertificato," & vbCrLf
          Sql += "          Articoli.DCertificato," & vbCrLf
          ' Lotti is 1 only when Articoli.TpLotto is 'T'; any other lot type, including 'N', sends
          ' 0.
          Sql += "          CASE WHEN Articoli.TpLotto = 'T' THEN 1 ELSE 0 END AS Lotti" & vbCrLf
          Sql += "FROM      ReWiDeSync" & vbCrLf
          Sql += "INNER     JOIN Articoli" & vbCrLf
          ' The queue's IdItem is matched against Articoli.CaId, while the article code Ca is what
          ' the service receives.
          Sql += "ON        Articoli.CaId = ReWiDeSync.IdItem" & vbCrLf
          Sql += "WHERE     ReWiDeSync.OpItem = 'I'" & vbCrLf
          Sql += "AND       ReWiDeSync.TpItem = 'A'" & vbCrLf
          Sql += "AND       Articoli.ReWiDeNo = 0" & vbCrLf
          Sql += "ORDER BY ReWiDeSync.SyncId"

          Using SqlCommand As New SqlCommand(Sql, SqlConnection)
            SqlCommand.CommandType = CommandType.Text
            Dim sqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()

            While sqlDataReader.Read
              Dim dr As DataRow = ReWiDeSync.NewRow
              GoPlusServiceModule.TableSetRow(dr, sqlDataReader, "SyncId", "Ca", "DesArt", "DesSup", "CodCategoria", "CodClassificazione", "CodStatoFisico", "CodCapacita", "Gradazione", "CodColore", "Annata", "CodZonaViticola", "CodDopIgp", "CodPraticaEno", "AttoCert", "NCertificato", "DCertificato", "Lotti")
              ReWiDeSync.Rows.Add(dr)
            End While
            sqlDataReader.Close()
          End Using
        End Using

        ' ***********************************************
        ' *** Se non vi sono dati da aggiornare esce
        ' ***********************************************
        If ReWiDeSync.Rows.Count = 0 Then Exit Do

        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Invoca web service ReWiDe
        ' *****************************
        If ReWiDeWs.ReWiDeInsProdottiV1(CodUtente, PswUtente, CodDominio, CodAzienda, ReWiDeSync) Then
          WriteLogEntry("ReWiDeSyncReWiDeInsProdotti (" & m_Azienda.NomeDb & ") - Errore autenticazione - Url: " & Url & " - Azienda: " & CodAzienda & " - Utente: " & CodUtente)
          Exit Do
        Else
          SyncCommit(ReWiDeSync)
        End If
      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncReWiDeInsProdotti (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeInsProdotti (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Sends one document per pass, with one row per line, or per lot where lots apply, and only rows
  ''' whose line depot has a registry code. It repeats until no document with such a line is left.
  ''' </summary>
  Private Sub SyncReWiDeInsDoc(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeInsDoc (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' ***********************************************
        ' *** Legge da ReWiDeSync
        ' ***********************************************
        Dim ReWiDeSync As New DataTable("Doc")
        With ReWiDeSync
          .Columns.Add(New DataColumn("SyncId", Type.GetType("System.Int32")))
          ' DocStart, DocEnd, DepStart and DepEnd come from the query as 0 and are set in memory
          ' below, after blank-depot rows are removed.
          .Columns.Add(New DataColumn("DocStart", Type.GetType("System.Boolean")))
          .Columns.Add(New DataColumn("DocEnd", Type.GetType("System.Boolean")))
          .Columns.Add(New DataColumn("DepStart", Type.GetType("System.Boolean")))
          .Columns.Add(New DataColumn("DepEnd", Type.GetType("System.Boolean")))
          .Columns.Add(New DataColumn("DocId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("Anno", Type.GetType("System.Int16")))
          .Columns.Add(New DataColumn("TpDoc", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("JSeqDoc", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("YDoc", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("DDoc", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("YDdt", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("DDdt", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("AnnoFat", Type.GetType("System.Int16")))
          .Columns.Add(New DataColumn("JSeqFat", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("YFat", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("DFat", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("DesCauMaga", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("TpConto", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("TpContoRwd", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("TpContoDest", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("TpContoDestRwd", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("JConto", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("JContoDest", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("JRecapito", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("RigaId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("Riga", Type.GetType("System.Int16")))
          .Columns.Add(New DataColumn("Ca", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Um", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("TpLotto", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("RigaLotPlusId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("YLotto", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("DScadenza", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("Qt", Type.GetType("System.Decimal")))
          .Columns.Add(New DataColumn("CodICQRF", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("JOpeRwd", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("JEsoneroRwd", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("TpDocRifVini", Type.GetType("System.String")))
        End With

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          Dim Sql As String = ""
          Sql += "SELECT    ReWiDeSync.SyncId," & vbCrLf
          Sql += "          0 AS DocStart," & vbCrLf
          Sql += "          0 AS DocEnd," & vbCrLf
          Sql += "          0 AS DepStart," & vbCrLf
          Sql += "          0 AS DepEnd," & vbCrLf
          Sql += "          DocTes.DocId," & vbCrLf
          Sql += "          DocTes.Anno," & vbCrLf
          Sql += "          DocTes.TpDoc," & vbCrLf
          Sql += "          DocTes.JSeqDoc," & vbCrLf
          Sql += "          DocTes.YDoc," & vbCrLf
          Sql += "          DocTes.DDoc," & vbCrLf
          Sql += "          DocTes.YDDt," & vbCrLf
          Sql += "          DocTes.DDdt," & vbCrLf
          Sql += "          DocTes.AnnoFat," & vbCrLf
          Sql += "          DocTes.JSeqFat," & vbCrLf
          Sql += "          DocTes.YFat," & vbCrLf
          Sql += "          DocTes.DFat," & vbCrLf
          Sql += "          DocTes.DesCauMaga," & vbCrLf
          ' A line is sent against the primary depot's JForniCarTraRwd account, with TpConto 'F',
          ' when four conditions hold: the head causal has CauTraDepRwd 1, the line causal has
          ' CauCarTraRwd 1 and differs from the head causal, and that account is not 0. For
          ' example, with head causal 10, flagged line causal 11 and depot account 500, the line
          ' goes as 'F'/500, while a line with causal 10 keeps the document's own account.
          Sql += "          CASE WHEN CauMagazzinoTes.CauTraDepRwd = 1 AND CauMagazzinoRig.CauCarTraRwd = 1 AND DocRig.JCauMaga <> DocTes.JCauMaga AND DepositiPri.JForniCarTraRwd <> 0 THEN 'F'                         ELSE DocTes.TpConto END AS TpConto," & vbCrLf
          Sql += "          CASE WHEN CauMagazzinoTes.CauTraDepRwd = 1 AND CauMagazzinoRig.CauCarTraRwd = 1 AND DocRig.JCauMaga <> DocTes.JCauMaga AND DepositiPri.JForniCarTraRwd <> 0 THEN DepositiPri.JForniCarTraRwd ELSE DocTes.JConto  END AS JConto," & vbCrLf
          Sql += "          DocTes.TpContoDest," & vbCrLf
          Sql += "          DocTes.JContoDest," & vbCrLf
          Sql += "          CauMagazzinoRig.TpContoRwd," & vbCrLf
          Sql += "          CauMagazzinoRig.TpContoDestRwd," & vbCrLf
          Sql += "          DocTes.JRecapito," & vbCrLf
          Sql += "          DocRig.RigaId," & vbCrLf
          Sql += "          DocRig.Riga," & vbCrLf
          Sql += "          Articoli.Ca," & vbCrLf
          ' The article unit, with trailing spaces removed, is compared with the four units set in
          ' ParamRwd. The first match in the order G, KG, LT, PCS sets the code sent; with no
          ' match the article's own unit goes out unchanged. For example, if ParamRwd.UmLt holds
          ' 'L' and the article has 'L  ', 'LT' is sent.
          Sql += "          CASE WHEN RTRIM(Articoli.Um) = RTRIM(ParamRwd.UmG)   THEN 'G'" & vbCrLf
          Sql += "               WHEN RTRIM(Articoli.Um) = RTRIM(ParamRwd.UmKg)  THEN 'KG'" & vbCrLf
          Sql += "               WHEN RTRIM(Articoli.Um) = RTRIM(ParamRwd.UmLt)  THEN 'LT'" & vbCrLf
          Sql += "               WHEN RTRIM(Articoli.Um) = RTRIM(ParamRwd.UmPcs) THEN 'PCS' ELSE Articoli.Um END AS Um," & vbCrLf
          ' TpLotto is sent as the article's own type only when lots are enabled in ParamGen, in
          ' the document's sequence and in the line causal; otherwise it is 'N'.
          Sql += "          CASE WHEN ParamGen.Lotti = 1 AND Sequenze.Lotti = 1 AND CauMagazzinoRig.Lotti = 1                                                                                                                                                    THEN Articoli.TpLotto     ELSE 'N'       END AS TpLotto," & vbCrLf
          ' Lot fields are filled only when, in addition, the article's type is not 'N' and the
          ' line has DocRigLot rows. Through the LEFT JOIN, a line with two lots of 4 and 6 then
          ' yields two rows with Qt 4 and 6, each with its own RigaLotId, YLotto and DScadenza. A
          ' line without lot rows yields one row with RigaLotPlusId 0, an empty YLotto, DScadenza
          ' 0 and DocRig.Qt.
          Sql += "          CASE WHEN ParamGen.Lotti = 1 AND Sequenze.Lotti = 1 AND CauMagazzinoRig.Lotti = 1 AND Articoli.TpLotto <> 'N' AND EXISTS (SELECT TOP 1 DocRigLotChk.RigaId FROM DocRigLot AS DocRigLotChk WHERE DocRigLotChk.RigaId = DocRig.RigaId) THEN DocRigLot.RigaLotId  ELSE 0         END AS RigaLotPlusId," & vbCrLf
          Sql += "          CASE WHEN ParamGen.Lotti = 1 AND Sequenze.Lotti = 1 AND CauMagazzinoRig.Lotti = 1 AND Articoli.TpLotto <> 'N' AND EXISTS (SELECT TOP 1 DocRigLotChk.RigaId FROM DocRigLot AS DocRigLotChk WHERE DocRigLotChk.RigaId = DocRig.RigaId) THEN DocRigLot.YLotto     ELSE ''        END AS YLotto," & vbCrLf
          Sql += "          CASE WHEN ParamGen.Lotti = 1 AND Sequenze.Lotti = 1 AND CauMagazzinoRig.Lotti = 1 AND Articoli.TpLotto <> 'N' AND EXISTS (SELECT TOP 1 DocRigLotChk.RigaId FROM DocRigLot AS DocRigLotChk WHERE DocRigLotChk.RigaId = DocRig.RigaId) THEN DocRigLot.DScadenza  ELSE 0         END AS DScadenza," & vbCrLf
          Sql += "          CASE WHEN ParamGen.Lotti = 1 AND Sequenze.Lotti = 1 AND CauMagazzinoRig.Lotti = 1 AND Articoli.TpLotto <> 'N' AND EXISTS (SELECT TOP 1 DocRigLotChk.RigaId FROM DocRigLot AS DocRigLotChk WHERE DocRigLotChk.RigaId = DocRig.RigaId) THEN DocRigLot.Qt         ELSE DocRig.Qt END AS Qt," & vbCrLf
          ' CodICQRF comes from the line's depot, not the primary depot; rows where it is blank
          ' are dropped in memory below.
          Sql += "          DepositiRig.CodICQRF," & vbCrLf
          Sql += "          CauMagazzinoRig.JOpeRwd1 AS JOpeRwd," & vbCrLf
          Sql += "          CauMagazzinoRig.JEsoneroRwd," & vbCrLf
          Sql += "          Sequenze.TpDocRifVini" & vbCrLf
          Sql += "FROM      ReWiDeSync" & vbCrLf
          Sql += "INNER     JOIN DocTes" & vbCrLf
          Sql += "ON        DocTes.DocId = ReWiDeSync.IdItem" & vbCrLf
          Sql += "INNER     JOIN DocRig" & vbCrLf
          Sql += "ON        DocRig.DocId = DocTes.DocId" & vbCrLf
          Sql += "LEFT      JOIN DocRigLot" & vbCrLf
          Sql += "ON        DocRigLot.RigaId = DocRig.RigaId" & vbCrLf
          Sql += "INNER     JOIN Sequenze" & vbCrLf
          Sql += "ON        Sequenze.TpSeq = DocTes.TpDoc" & vbCrLf
          Sql += "AND       Sequenze.JSeq  = DocTes.JSeqDoc" & vbCrLf
          ' Depositi is joined twice: DepositiPri, for the head's primary depot, is used only for
          ' JForniCarTraRwd, and DepositiRig supplies each line's depot.
          Sql += "INNER     JOIN Depositi AS DepositiPri" & vbCrLf
          Sql += "ON        DepositiPri.JTab = DocTes.JDepPri" & vbCrLf
          Sql += "INNER     JOIN Depositi AS DepositiRig" & vbCrLf
          Sql += "ON        DepositiRig.JTab = DocRig.JDep" & vbCrLf
          Sql += "INNER     JOIN CauMagazzino AS CauMagazzinoTes" & vbCrLf
          Sql += "ON        CauMagazzinoTes.JTab = DocTes.JCauMaga" & vbCrLf
          Sql += "INNER     JOIN CauMagazzino AS CauMagazzinoRig" & vbCrLf
          Sql += "ON        CauMagazzinoRig.JTab = DocRig.JCauMaga" & vbCrLf
          Sql += "INNER     JOIN Articoli" & vbCrLf
          Sql += "ON        Articoli.CaId     = DocRig.CaId" & vbCrLf
          ' Lines of articles with ReWiDeNo <> 0 never appear in the rows sent. A document whose
          ' lines are all such articles is not picked below.
          Sql += "AND       Articoli.ReWiDeNo = 0" & vbCrLf
          Sql += "INNER     JOIN ParamGen" & vbCrLf
          ' ParamGen and ParamRwd are joined on KeyTab 0, so each table must hold that one row;
          ' without it the query returns nothing and the step ends.
          Sql += "ON        ParamGen.KeyTab = 0" & vbCrLf
          Sql += "INNER     JOIN ParamRwd" & vbCrLf
          Sql += "ON        ParamRwd.KeyTab = 0" & vbCrLf
          ' Each pass sends exactly one document: the queue entry whose document has the lowest
          ' DDoc, with DocId breaking ties. Documents therefore reach the registry in
          ' document-date order, not in queue order. Every returned row carries that one SyncId.
          ' Only a document with a line for the registry (an article not excluded, in a depot with
          ' a registry code) is picked. Any other stays queued and holds back no later document.
          Sql += "WHERE     ReWiDeSync.SyncId IN (  SELECT  TOP 1 ReWiDeSync.SyncId" & vbCrLf
          Sql += "                                  FROM    ReWiDeSync" & vbCrLf
          Sql += "                                  INNER   JOIN DocTes" & vbCrLf
          Sql += "                                  ON      DocTes.DocId = ReWiDeSync.IdItem" & vbCrLf
          Sql += "                                  WHERE   ReWiDeSync.OpItem = 'I'" & vbCrLf
          Sql += "                                  AND     ReWiDeSync.TpItem = 'D'" & vbCrLf
          Sql += "                                  AND     EXISTS (SELECT DocRigChk.RigaId FROM DocRig AS DocRigChk INNER JOIN Depositi AS DepositiChk ON DepositiChk.JTab = DocRigChk.JDep INNER JOIN Articoli AS ArticoliChk ON ArticoliChk.CaId = DocRigChk.CaId WHERE DocRigChk.DocId = DocTes.DocId AND DepositiChk.CodICQRF <> '' AND ArticoliChk.ReWiDeNo = 0)" & vbCrLf
          Sql += "                                  ORDER BY DocTes.DDoc, DocTes.DocId)" & vbCrLf
          ' Rows are grouped by line depot and then by JOpeRwd1, so each depot's lines are
          ' contiguous. The flag pass below depends on that grouping to mark one start and one end
          ' per depot.
          Sql += "ORDER BY DocTes.DocId, DepositiRig.CodICQRF, CauMagazzinoRig.JOpeRwd1, DocRig.Riga"


          Using SqlCommand As New SqlCommand(Sql, SqlConnection)
            SqlCommand.CommandType = CommandType.Text
            Dim sqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()

            While sqlDataReader.Read
              Dim dr As DataRow = ReWiDeSync.NewRow
              GoPlusServiceModule.TableSetRow(dr, sqlDataReader, "SyncId", "DocStart", "DocEnd", "DepStart", "DepEnd", "DocId", "Anno", "TpDoc", "JSeqDoc", "YDoc", "DDoc", "YDdt", "DDdt", "AnnoFat", "JSeqFat", "YFat", "DFat", "DesCauMaga", "TpConto", "TpContoRwd", "TpContoDest", "TpContoDestRwd", "JConto", "JContoDest", "JRecapito", "RigaId", "Riga", "Ca", "Um", "TpLotto", "RigaLotPlusId", "YLotto", "DScadenza", "Qt", "CodICQRF", "JOpeRwd", "JEsoneroRwd", "TpDocRifVini")
              ReWiDeSync.Rows.Add(dr)
            End While
            sqlDataReader.Close()
          End Using
        End Using

        ' ***********************************************
        ' *** Elimina le righe che non hanno deposito WiDe
        ' ***********************************************
        Dim i As Int16 = 0
        ' Deleting a row that was only added to the table removes it from Rows at once. The index
        ' therefore stays put after a delete and advances only past a kept row. For example, with
        ' codes A, blank, B: row 1 is removed, B moves to index 1 and is checked next.
        Do Until i = ReWiDeSync.Rows.Count
          ' A NULL code reads as an empty string here, so NULL, empty and all-space codes are all
          ' dropped.
          If ReWiDeSync.Rows(i)("CodICQRF").ToString.Trim = "" Then
            ReWiDeSync.Rows(i).Delete()
          Else
            i += 1
          End If
        Loop

        ' ***********************************************
        ' *** Inserisce DocStart, DocEnd, DepStart e DepEnd
        ' ***********************************************
        Dim DocId As Integer = 0
        Dim CodICQRF As String = ""
        For i = 0 To ReWiDeSync.Rows.Count - 1
          Dim dr As DataRow = ReWiDeSync.Rows(i)
          ' Only one document comes per pass, so this branch fires on the first row alone. If a
          ' batch held several documents, it would also close the previous row's blocks.
          If dr("DocId") <> DocId Then
            dr("DocStart") = True
            dr("DepStart") = True
            If i > 0 Then
              ReWiDeSync.Rows(i - 1)("DocEnd") = True
              ReWiDeSync.Rows(i - 1)("DepEnd") = True
            End If
            DocId = dr("DocId")
          End If

          ' The comparison ignores case, so codes 'ab' and 'AB' stay one block. Trace for codes A,
          ' A, B: row 0 gets DocStart and DepStart; at row 2, that row gets DepStart and row 1
          ' gets DepEnd; after the loop, row 2 gets DocEnd and DepEnd.
          If String.Compare(dr("CodICQRF"), CodICQRF, True) <> 0 Then
            dr("DepStart") = True
            If i > 0 Then
              ReWiDeSync.Rows(i - 1)("DepEnd") = True
            End If
            CodICQRF = dr("CodICQRF")
          End If
        Next
        ' The last row closes both open blocks. The guard covers a table emptied by the deletions,
        ' which then ends the loop just below.
        If ReWiDeSync.Rows.Count <> 0 Then
          ReWiDeSync.Rows(ReWiDeSync.Rows.Count - 1)("DocEnd") = True
          ReWiDeSync.Rows(ReWiDeSync.Rows.Count - 1)("DepEnd") = True
        End If

        ' ***********************************************
        ' *** Se non vi sono dati da aggiornare esce
        ' ***********************************************
        If ReWiDeSync.Rows.Count = 0 Then Exit Do

        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Invoca web service ReWiDe
        ' *****************************
        If ReWiDeWs.ReWiDeInsDoc(CodUtente, PswUtente, CodDominio, CodAzienda, ReWiDeSync) Then
          WriteLogEntry("ReWiDeSyncReWiDeInsDoc (" & m_Azienda.NomeDb & ") - Errore autenticazione - Url: " & Url & " - Azienda: " & CodAzienda & " - Utente: " & CodUtente)
          Exit Do
        Else
          ' SyncCommit runs once per row, so a document of many rows passes the same SyncId to
          ' sp_ReWiDeSync_Commit many times.
          SyncCommit(ReWiDeSync)
        End If
      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncReWiDeInsDoc (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeInsDoc (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Sends queued document deletions, at most ten per pass. The query reads only the queue, so a
  ''' deletion is sent even when the document no longer exists locally; DocId is simply the queue's
  ''' IdItem.
  ''' </summary>
  Private Sub SyncReWiDeDelDoc(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeDelDoc (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' ***********************************************
        ' *** Legge da ReWiDeSync
        ' ***********************************************
        Dim ReWiDeSync As New DataTable("Doc")
        With ReWiDeSync
          .Columns.Add(New DataColumn("SyncId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("DocId", Type.GetType("System.Int32")))
        End With

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          Dim Sql As String = ""
          ' TOP 10 with ORDER BY IdItem takes the ten lowest document ids first, not the earliest
          ' queue entries.
          Sql += "SELECT    TOP 10" & vbCrLf
          Sql += "          SyncId," & vbCrLf
          Sql += "          IdItem AS DocId" & vbCrLf
          Sql += "FROM      ReWiDeSync" & vbCrLf
          Sql += "WHERE     OpItem = 'D'" & vbCrLf
          Sql += "AND       TpItem = 'D'" & vbCrLf
          Sql += "ORDER BY IdItem"

          Using SqlCommand As New SqlCommand(Sql, SqlConnection)
            SqlCommand.CommandType = CommandType.Text
            Dim sqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()

            While sqlDataReader.Read
              Dim dr As DataRow = ReWiDeSync.NewRow
              GoPlusServiceModule.TableSetRow(dr, sqlDataReader, "SyncId", "DocId")
              ReWiDeSync.Rows.Add(dr)
            End While
            sqlDataReader.Close()
          End Using
        End Using

        ' ***********************************************
        ' *** Se non vi sono dati da aggiornare esce
        ' ***********************************************
        If ReWiDeSync.Rows.Count = 0 Then Exit Do

        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Invoca web service ReWiDe
        ' *****************************
        If ReWiDeWs.ReWiDeDelDoc(CodUtente, PswUtente, CodDominio, CodAzienda, ReWiDeSync) Then
          WriteLogEntry("ReWiDeSyncReWiDeDelDoc (" & m_Azienda.NomeDb & ") - Errore autenticazione - Url: " & Url & " - Azienda: " & CodAzienda & " - Utente: " & CodUtente)
          Exit Do
        Else
          SyncCommit(ReWiDeSync)
        End If

      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncReWiDeDelDoc (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeDelDoc (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Sends one transport document with TpItem 'V' per pass, as one row per line. Each row carries
  ''' its primary depot's CodICQRF, and the rows are marked with DocStart and DocEnd.
  ''' </summary>
  Private Sub SyncReWiDeInsMvv(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeInsMvv (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' ***********************************************
        ' *** Legge da ReWiDeSync
        ' ***********************************************
        Dim ReWiDeSync As New DataTable("Doc")
        With ReWiDeSync
          .Columns.Add(New DataColumn("SyncId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("DocStart", Type.GetType("System.Boolean")))
          .Columns.Add(New DataColumn("DocEnd", Type.GetType("System.Boolean")))
          .Columns.Add(New DataColumn("CodICQRF", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("DocId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("RigaId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("Anno", Type.GetType("System.Int16")))
          .Columns.Add(New DataColumn("TpDoc", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("JSeqDoc", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("YDoc", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("DDoc", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("JConto", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("JContoDest", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("JRecapito", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("JAcquirente", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("JVettore1", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("JTrasporto", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("JMezzo", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("CodOperatoreAccisa", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("LSpedIndirizzo", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("LSpedCap", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("LSpedComune", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("LSpedProvincia", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("TargaMezzo", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("TargaRimorchio", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("DPartenza", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("OraPartenza", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("ConducenteNome", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("ConducenteCognome", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("ConducenteEmail", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("ConducentePrefCell", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("ConducenteNumCell", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("NoteAltre", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("NoteAttestati", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Ca", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("TipoProdotto", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Um", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("Qt", Type.GetType("System.Decimal")))
          .Columns.Add(New DataColumn("QtCartone", Type.GetType("System.Decimal")))
          .Columns.Add(New DataColumn("Colli", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("Nomenclatura", Type.GetType("System.String")))
        End With

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          Dim Sql As String = ""
          Sql += "SELECT    ReWiDeSync.SyncId," & vbCrLf
          Sql += "          0 AS DocStart," & vbCrLf
          Sql += "          0 AS DocEnd," & vbCrLf
          Sql += "          Depositi.CodICQRF," & vbCrLf
          Sql += "          DocTes.DocId," & vbCrLf
          Sql += "          DocRig.RigaId," & vbCrLf
          Sql += "          DocTes.Anno," & vbCrLf
          Sql += "          DocTes.TpDoc," & vbCrLf
          Sql += "          DocTes.JSeqDoc," & vbCrLf
          Sql += "          DocTes.YDoc," & vbCrLf
          Sql += "          DocTes.DDoc," & vbCrLf
          Sql += "          DocTes.JConto," & vbCrLf
          ' JContoDest is sent only when it is set and differs from JConto. JConto 120 with
          ' JContoDest 120 or 0 gives 0; with JContoDest 130 it gives 130.
          Sql += "          CASE WHEN DocTes.JContoDest <> 0 AND DocTes.JContoDest <> DocTes.JConto THEN DocTes.JContoDest ELSE 0 END AS JContoDest," & vbCrLf
          Sql += "          DocTes.JRecapito," & vbCrLf
          Sql += "          DocTes.JVettore1," & vbCrLf
          Sql += "          DocTes.DPartenza," & vbCrLf
          Sql += "          DocTes.OraPartenza," & vbCrLf
          Sql += "          DocTes.Targa                       AS TargaMezzo," & vbCrLf
          Sql += "          DocTesExt.JAcquirenteMvv           AS JAcquirente," & vbCrLf
          Sql += "          DocTesExt.JTrasportoMvv            AS JTrasporto," & vbCrLf
          Sql += "          DocTesExt.JMezzoMvv                AS JMezzo," & vbCrLf
          Sql += "          DocTesExt.LSpedIndirizzoMvv        AS LSpedIndirizzo," & vbCrLf
          Sql += "          DocTesExt.LSpedCapMvv              AS LSpedCap," & vbCrLf
          ' Only the last three characters of the stored municipality code are sent, so 'X0012'
          ' becomes '012'.
          Sql += "          RIGHT(DocTesExt.LSpedComuneMvv, 3) AS LSpedComune," & vbCrLf
          Sql += "          DocTesExt.LSpedProvinciaMvv        AS LSpedProvincia," & vbCrLf
          Sql += "          DocTesExt.TargaRimorchioMvv        AS TargaRimorchio," & vbCrLf
          Sql += "          DocTesExt.ConducenteNomeMvv        AS ConducenteNome," & vbCrLf
          Sql += "          DocTesExt.ConducenteCognomeMvv     AS ConducenteCognome," & vbCrLf
          Sql += "          DocTesExt.ConducenteEmailMvv       AS ConducenteEmail," & vbCrLf
          Sql += "          DocTesExt.ConducentePrefCellMvv    AS ConducentePrefCell," & vbCrLf
          Sql += "          DocTesExt.ConducenteNumCellMvv     AS ConducenteNumCell," & vbCrLf
          Sql += "          DocTesExt.NoteAltreMvv             AS NoteAltre," & vbCrLf
          Sql += "          DocTesExt.NoteAttestatiMvv         AS NoteAttestati," & vbCrLf
          Sql += "          CliFor.CodOperatoreAccisa," & vbCrLf
          Sql += "          Articoli.Ca," & vbCrLf
          ' The product type is computed in the database by the function GetTipoProdottoMvv, once
          ' per article row.
          Sql += "          dbo.GetTipoProdottoMvv(Articoli.CaId) AS TipoProdotto," & vbCrLf
          Sql += "          CASE WHEN RTRIM(Articoli.Um) = RTRIM(ParamRwd.UmG)   THEN 'G'" & vbCrLf
          Sql += "               WHEN RTRIM(Articoli.Um) = RTRIM(ParamRwd.UmKg)  THEN 'KG'" & vbCrLf
          Sql += "               WHEN RTRIM(Articoli.Um) = RTRIM(ParamRwd.UmLt)  THEN 'LT'" & vbCrLf
          Sql += "               WHEN RTRIM(Articoli.Um) = RTRIM(ParamRwd.UmPcs) THEN 'PCS' ELSE Articoli.Um END AS Um," & vbCrLf
          Sql += "          DocRig.Qt," & vbCrLf
          ' QtCartone is 0 when the document's sequence has TpInsQtColli 'N'; Colli is sent as
          ' stored.
          Sql += "          CASE WHEN Sequenze.TpInsQtColli <> 'N' THEN DocRig.QtCartone ELSE 0 END AS QtCartone," & vbCrLf
          Sql += "          DocRig.Colli," & vbCrLf
          Sql += "          DocRig.Nomenclatura" & vbCrLf
          Sql += "FROM      ReWiDeSync" & vbCrLf
          Sql += "INNER     JOIN DocTes" & vbCrLf
          Sql += "ON        DocTes.DocId = ReWiDeSync.IdItem" & vbCrLf
          Sql += "INNER     JOIN DocTesExt" & vbCrLf
          Sql += "ON        DocTesExt.DocId = DocTes.DocId" & vbCrLf
          Sql += "INNER     JOIN DocRig" & vbCrLf
          Sql += "ON        DocRig.DocId = DocTes.DocId" & vbCrLf
          Sql += "INNER     JOIN Sequenze" & vbCrLf
          Sql += "ON        Sequenze.TpSeq = DocTes.TpDoc" & vbCrLf
          Sql += "AND       Sequenze.JSeq  = DocTes.JSeqDoc" & vbCrLf
          ' Unlike the document step, the depot here is the head's primary depot. Every row of a
          ' document therefore carries the same CodICQRF, and no rows need to be removed in
          ' memory.
          Sql += "INNER     JOIN Depositi" & vbCrLf
          Sql += "ON        Depositi.JTab = DocTes.JDepPri" & vbCrLf
          Sql += "INNER     JOIN CauMagazzino" & vbCrLf
          Sql += "ON        CauMagazzino.JTab = DocTes.JCauMaga" & vbCrLf
          ' Inner joins to DocTesExt, CliFor, Sequenze and CauMagazzino mean that a picked
          ' document missing any of them returns no rows, and an empty table ends the step.
          Sql += "INNER     JOIN CliFor" & vbCrLf
          Sql += "ON        CliFor.TpConto = DocTes.TpConto" & vbCrLf
          Sql += "AND       CliFor.JConto  = DocTes.JConto" & vbCrLf
          Sql += "INNER     JOIN Articoli" & vbCrLf
          Sql += "ON        Articoli.CaId     = DocRig.CaId" & vbCrLf
          Sql += "AND       Articoli.ReWiDeNo = 0" & vbCrLf
          Sql += "INNER     JOIN ParamRwd" & vbCrLf
          Sql += "ON        ParamRwd.KeyTab = 0" & vbCrLf
          ' One transport document is picked per pass: the one with the lowest DDoc, then the
          ' lowest DocId, among the pickable 'V' entries, as in the document step.
          Sql += "WHERE     ReWiDeSync.SyncId IN (  SELECT  TOP 1 ReWiDeSync.SyncId" & vbCrLf
          Sql += "                                  FROM    ReWiDeSync" & vbCrLf
          Sql += "                                  INNER   JOIN DocTes" & vbCrLf
          Sql += "                                  ON      DocTes.DocId = ReWiDeSync.IdItem" & vbCrLf
          Sql += "                                  INNER   JOIN DocTesExt" & vbCrLf
          Sql += "                                  ON      DocTesExt.DocId = DocTes.DocId" & vbCrLf
          ' The subquery also joins DocTesExt, so a transport document without an extension row is
          ' never picked. Nor is one with no line for the registry (primary depot without a
          ' registry code, or only excluded articles): it stays queued and holds back no later one.
          Sql += "                                  WHERE   ReWiDeSync.OpItem = 'I'" & vbCrLf
          Sql += "                                  AND     ReWiDeSync.TpItem = 'V'" & vbCrLf
          Sql += "                                  AND     EXISTS (SELECT DocRigChk.RigaId FROM DocRig AS DocRigChk INNER JOIN Depositi AS DepositiChk ON DepositiChk.JTab = DocTes.JDepPri INNER JOIN Articoli AS ArticoliChk ON ArticoliChk.CaId = DocRigChk.CaId WHERE DocRigChk.DocId = DocTes.DocId AND DepositiChk.CodICQRF <> '' AND ArticoliChk.ReWiDeNo = 0)" & vbCrLf
          Sql += "                                  ORDER BY DocTes.DDoc, DocTes.DocId)" & vbCrLf
          ' This repeats the subquery's depot check on the outer rows. Lines for articles whose
          ' ReWiDeNo is not 0 are still left out by the Articoli join.
          Sql += "AND       Depositi.CodICQRF <> ''" & vbCrLf
          Sql += "ORDER BY DocTes.DocId, DocRig.Riga"


          Using SqlCommand As New SqlCommand(Sql, SqlConnection)
            SqlCommand.CommandType = CommandType.Text
            Dim sqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()

            While sqlDataReader.Read
              Dim dr As DataRow = ReWiDeSync.NewRow
              GoPlusServiceModule.TableSetRow(dr, sqlDataReader, "SyncId", "DocStart", "DocEnd", "CodICQRF", "DocId", "RigaId", "Anno", "TpDoc", "JSeqDoc", "YDoc", "DDoc", "JConto", "JContoDest", "JRecapito", "JAcquirente", "JVettore1", "JTrasporto", "JMezzo", "CodOperatoreAccisa", "LSpedIndirizzo", "LSpedCap", "LSpedComune", "LSpedProvincia", "TargaMezzo", "TargaRimorchio", "DPartenza", "OraPartenza", "ConducenteNome", "ConducenteCognome", "ConducenteEmail", "ConducentePrefCell", "ConducenteNumCell", "NoteAltre", "NoteAttestati", "Ca", "TipoProdotto", "Um", "Qt", "QtCartone", "Colli", "Nomenclatura")
              ReWiDeSync.Rows.Add(dr)
            End While
            sqlDataReader.Close()
          End Using
        End Using

        ' ***********************************************
        ' *** Inserisce DocStart e DocEnd
        ' ***********************************************
        Dim DocId As Integer = 0
        ' The marking is the same as in the document step, but without depot blocks: the first row
        ' gets DocStart and the last gets DocEnd, and a single row gets both.
        For i As Int16 = 0 To ReWiDeSync.Rows.Count - 1
          Dim dr As DataRow = ReWiDeSync.Rows(i)
          If dr("DocId") <> DocId Then
            dr("DocStart") = True
            If i > 0 Then
              ReWiDeSync.Rows(i - 1)("DocEnd") = True
            End If
            DocId = dr("DocId")
          End If
        Next
        If ReWiDeSync.Rows.Count <> 0 Then
          ReWiDeSync.Rows(ReWiDeSync.Rows.Count - 1)("DocEnd") = True
        End If

        ' ***********************************************
        ' *** Se non vi sono dati da aggiornare esce
        ' ***********************************************
        If ReWiDeSync.Rows.Count = 0 Then Exit Do

        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Invoca web service ReWiDe
        ' *****************************
        If ReWiDeWs.ReWiDeInsMvv(CodUtente, PswUtente, CodDominio, CodAzienda, ReWiDeSync) Then
          WriteLogEntry("ReWiDeSyncReWiDeInsMvv (" & m_Azienda.NomeDb & ") - Errore autenticazione - Url: " & Url & " - Azienda: " & CodAzienda & " - Utente: " & CodUtente)
          Exit Do
        Else
          SyncCommit(ReWiDeSync)
        End If

      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncReWiDeInsMvv (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeInsMvv (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Sends queued deletions of transport documents, at most ten per pass by document id, each with
  ''' its primary depot's CodICQRF. Because the query joins DocTes and Depositi, an entry is read
  ''' only while its document and depot still exist locally.
  ''' </summary>
  Private Sub SyncReWiDeDelMvv(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeDelMvv (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' ***********************************************
        ' *** Legge da ReWiDeSync
        ' ***********************************************
        Dim ReWiDeSync As New DataTable("Doc")
        With ReWiDeSync
          .Columns.Add(New DataColumn("SyncId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("CodICQRF", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("DocId", Type.GetType("System.Int32")))
        End With

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          Dim Sql As String = ""
          ' TOP 10 ordered by IdItem, as in the document delete step.
          Sql += "SELECT    TOP 10" & vbCrLf
          Sql += "          ReWiDeSync.SyncId," & vbCrLf
          Sql += "          DocTes.DocId," & vbCrLf
          Sql += "          Depositi.CodICQRF" & vbCrLf
          Sql += "FROM      ReWiDeSync" & vbCrLf
          Sql += "INNER     JOIN DocTes" & vbCrLf
          Sql += "ON        DocTes.DocId = ReWiDeSync.IdItem" & vbCrLf
          Sql += "INNER     JOIN Depositi" & vbCrLf
          Sql += "ON        Depositi.JTab = DocTes.JDepPri" & vbCrLf
          Sql += "WHERE     ReWiDeSync.OpItem = 'D'" & vbCrLf
          Sql += "AND       ReWiDeSync.TpItem = 'V'" & vbCrLf
          Sql += "ORDER BY ReWiDeSync.IdItem"

          Using SqlCommand As New SqlCommand(Sql, SqlConnection)
            SqlCommand.CommandType = CommandType.Text
            Dim sqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()

            While sqlDataReader.Read
              Dim dr As DataRow = ReWiDeSync.NewRow
              GoPlusServiceModule.TableSetRow(dr, sqlDataReader, "SyncId", "DocId", "CodICQRF")
              ReWiDeSync.Rows.Add(dr)
            End While
            sqlDataReader.Close()
          End Using
        End Using

        ' ***********************************************
        ' *** Se non vi sono dati da aggiornare esce
        ' ***********************************************
        If ReWiDeSync.Rows.Count = 0 Then Exit Do

        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Invoca web service ReWiDe
        ' *****************************
        If ReWiDeWs.ReWiDeDelMvv(CodUtente, PswUtente, CodDominio, CodAzienda, ReWiDeSync) Then
          WriteLogEntry("ReWiDeSyncReWiDeDelMvv (" & m_Azienda.NomeDb & ") - Errore autenticazione - Url: " & Url & " - Azienda: " & CodAzienda & " - Utente: " & CodUtente)
          Exit Do
        Else
          SyncCommit(ReWiDeSync)
        End If

      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncReWiDeDelMvv (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeDelMvv (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Has the same shape as the delete step, but for queue entries with OpItem 'T'. The service
  ''' receives SyncId, DocId and CodICQRF for up to ten documents per pass.
  ''' </summary>
  Private Sub SyncReWiDeTraMvv(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeTraMvv (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' ***********************************************
        ' *** Legge da ReWiDeSync
        ' ***********************************************
        Dim ReWiDeSync As New DataTable("Doc")
        With ReWiDeSync
          .Columns.Add(New DataColumn("SyncId", Type.GetType("System.Int32")))
          .Columns.Add(New DataColumn("CodICQRF", Type.GetType("System.String")))
          .Columns.Add(New DataColumn("DocId", Type.GetType("System.Int32")))
        End With

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          Dim Sql As String = ""
          Sql += "SELECT    TOP 10" & vbCrLf
          Sql += "          ReWiDeSync.SyncId," & vbCrLf
          Sql += "          DocTes.DocId," & vbCrLf
          Sql += "          Depositi.CodICQRF" & vbCrLf
          Sql += "FROM      ReWiDeSync" & vbCrLf
          Sql += "INNER     JOIN DocTes" & vbCrLf
          Sql += "ON        DocTes.DocId = ReWiDeSync.IdItem" & vbCrLf
          Sql += "INNER     JOIN Depositi" & vbCrLf
          Sql += "ON        Depositi.JTab = DocTes.JDepPri" & vbCrLf
          Sql += "WHERE     ReWiDeSync.OpItem = 'T'" & vbCrLf
          Sql += "AND       ReWiDeSync.TpItem = 'V'" & vbCrLf
          Sql += "ORDER BY ReWiDeSync.IdItem"

          Using SqlCommand As New SqlCommand(Sql, SqlConnection)
            SqlCommand.CommandType = CommandType.Text
            Dim sqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()

            While sqlDataReader.Read
              Dim dr As DataRow = ReWiDeSync.NewRow
              GoPlusServiceModule.TableSetRow(dr, sqlDataReader, "SyncId", "DocId", "CodICQRF")
              ReWiDeSync.Rows.Add(dr)
            End While
            sqlDataReader.Close()
          End Using
        End Using

        ' ***********************************************
        ' *** Se non vi sono dati da aggiornare esce
        ' ***********************************************
        If ReWiDeSync.Rows.Count = 0 Then Exit Do

        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Invoca web service ReWiDe
        ' *****************************
        If ReWiDeWs.ReWiDeTraMvv(CodUtente, PswUtente, CodDominio, CodAzienda, ReWiDeSync) Then
          WriteLogEntry("ReWiDeSyncReWiDeTraMvv (" & m_Azienda.NomeDb & ") - Errore autenticazione - Url: " & Url & " - Azienda: " & CodAzienda & " - Utente: " & CodUtente)
          Exit Do
        Else
          SyncCommit(ReWiDeSync)
        End If

      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncReWiDeTraMvv (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSyncReWiDeTraMvv (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Pulls products from the service and applies each row through sp_Articoli_ReWiDeInsV2. The code
  ''' sends no acknowledgement back; the loop ends only when a call returns an empty table, and each
  ''' pass uses a fresh proxy.
  ''' </summary>
  Private Sub SyncPlusInsProdotti(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("SyncPlusInsProdotti (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Prodotti
        ' *****************************
        Dim dt As DataTable = ReWiDeWs.PlusInsProdottiV2(CodUtente, PswUtente, CodDominio, CodAzienda)
        ' An empty table is the only normal exit. An exception from the call or from a procedure
        ' ends the step through the catch.
        If dt.Rows.Count = 0 Then
          Exit Do
        End If

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          ' Rows are applied one by one on one connection with no transaction. If one fails, the
          ' earlier rows of the batch stay applied and the catch ends the step.
          For Each dr As DataRow In dt.Rows
            Using SqlCommand As New SqlCommand("sp_Articoli_ReWiDeInsV2", SqlConnection)
              SqlCommand.CommandType = CommandType.StoredProcedure

              With SqlCommand
                .Parameters.Add("ProdottoId", SqlDbType.Int)
                .Parameters("ProdottoId").Direction = ParameterDirection.Input
                .Parameters("ProdottoId").Value = dr("ProdottoId")

                ' String values longer than the declared sizes are cut to them by SqlParameter, so
                ' a 20-character CodProdotto arrives as its first 15 characters.
                .Parameters.Add("CodProdotto", SqlDbType.VarChar, 15)
                .Parameters("CodProdotto").Direction = ParameterDirection.Input
                .Parameters("CodProdotto").Value = dr("CodProdotto")

                .Parameters.Add("DesProdotto1", SqlDbType.VarChar, 50)
                .Parameters("DesProdotto1").Direction = ParameterDirection.Input
                .Parameters("DesProdotto1").Value = dr("DesProdotto1")

                .Parameters.Add("DesProdotto2", SqlDbType.VarChar, 50)
                .Parameters("DesProdotto2").Direction = ParameterDirection.Input
                .Parameters("DesProdotto2").Value = dr("DesProdotto2")

                .Parameters.Add("UmMaga", SqlDbType.VarChar, 3)
                .Parameters("UmMaga").Direction = ParameterDirection.Input
                .Parameters("UmMaga").Value = dr("UmMaga")

                .Parameters.Add("CodCategoria", SqlDbType.VarChar, 3)
                .Parameters("CodCategoria").Direction = ParameterDirection.Input
                .Parameters("CodCategoria").Value = dr("CodCategoria")

                .Parameters.Add("CodClassificazione", SqlDbType.Char, 1)
                .Parameters("CodClassificazione").Direction = ParameterDirection.Input
                .Parameters("CodClassificazione").Value = dr("CodClassificazione")

                .Parameters.Add("CodStatoFisico", SqlDbType.Char, 1)
                .Parameters("CodStatoFisico").Direction = ParameterDirection.Input
                .Parameters("CodStatoFisico").Value = dr("CodStatoFisico")

                .Parameters.Add("CodCapacita", SqlDbType.VarChar, 2)
                .Parameters("CodCapacita").Direction = ParameterDirection.Input
                .Parameters("CodCapacita").Value = dr("CodCapacita")

                .Parameters.Add("CodColore", SqlDbType.Char, 1)
                .Parameters("CodColore").Direction = ParameterDirection.Input
                .Parameters("CodColore").Value = dr("CodColore")

                .Parameters.Add("CodAnnata", SqlDbType.SmallInt)
                .Parameters("CodAnnata").Direction = ParameterDirection.Input
                .Parameters("CodAnnata").Value = dr("CodAnnata")

                .Parameters.Add("CodZonaViticola", SqlDbType.VarChar, 3)
                .Parameters("CodZonaViticola").Direction = ParameterDirection.Input
                .Parameters("CodZonaViticola").Value = dr("CodZonaViticola")

                .Parameters.Add("CodDopIgp", SqlDbType.VarChar, 14)
                .Parameters("CodDopIgp").Direction = ParameterDirection.Input
                .Parameters("CodDopIgp").Value = dr("CodDopIgp")

                .Parameters.Add("AttoCert", SqlDbType.Char, 1)
                .Parameters("AttoCert").Direction = ParameterDirection.Input
                .Parameters("AttoCert").Value = dr("AttoCert")

                .Parameters.Add("NumCertDOP", SqlDbType.VarChar, 30)
                .Parameters("NumCertDOP").Direction = ParameterDirection.Input
                .Parameters("NumCertDOP").Value = dr("NumCertDOP")

                .Parameters.Add("DataCertDOP", SqlDbType.Int)
                .Parameters("DataCertDOP").Direction = ParameterDirection.Input
                .Parameters("DataCertDOP").Value = dr("DataCertDOP")

                .Parameters.Add("Lotti", SqlDbType.Bit)
                .Parameters("Lotti").Direction = ParameterDirection.Input
                .Parameters("Lotti").Value = dr("Lotti")

                .Parameters.Add("CodPraticaEno", SqlDbType.VarChar, 2)
                .Parameters("CodPraticaEno").Direction = ParameterDirection.Input
                .Parameters("CodPraticaEno").Value = dr("CodPraticaEno")

                .Parameters.Add("CodProdottoGes", SqlDbType.VarChar, 15)
                .Parameters("CodProdottoGes").Direction = ParameterDirection.Input
                .Parameters("CodProdottoGes").Value = dr("CodProdottoGes")

                ' Gradazione is taken from the service column TitoloAlcolEff and sent as
                ' decimal(9,4): up to five digits before the point and four after.
                .Parameters.Add("Gradazione", SqlDbType.Decimal)
                .Parameters("Gradazione").Direction = ParameterDirection.Input
                .Parameters("Gradazione").Precision = 9
                .Parameters("Gradazione").Scale = 4
                .Parameters("Gradazione").Value = dr("TitoloAlcolEff")

                .ExecuteNonQuery()


              End With
            End Using
          Next
        End Using
      Loop
    Catch ex As Exception
      WriteError("SyncPlusInsProdotti (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("SyncPlusInsProdotti (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Pulls document lines from the service and applies them one row at a time through
  ''' sp_Doc_ReWiDeIns, in the order the service returned them.
  ''' </summary>
  Private Sub SyncPlusInsDoc(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncPlusInsDoc (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Doc
        ' *****************************
        Dim dt As DataTable = ReWiDeWs.PlusInsDoc(CodUtente, PswUtente, CodDominio, CodAzienda)
        If dt.Rows.Count = 0 Then
          Exit Do
        End If

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          For Each dr As DataRow In dt.Rows
            ' Each row runs its own command on the shared connection, with the default command
            ' timeout.
            Using SqlCommand As New SqlCommand("sp_Doc_ReWiDeIns", SqlConnection)
              SqlCommand.CommandType = CommandType.StoredProcedure

              With SqlCommand
                ' DocStart and DocEnd are passed through from the service. The procedure sees each
                ' document's rows between a start flag and an end flag only because For Each keeps
                ' the service's row order.
                .Parameters.Add("DocStart", SqlDbType.Bit)
                .Parameters("DocStart").Direction = ParameterDirection.Input
                .Parameters("DocStart").Value = dr("DocStart")

                .Parameters.Add("DocEnd", SqlDbType.Bit)
                .Parameters("DocEnd").Direction = ParameterDirection.Input
                .Parameters("DocEnd").Value = dr("DocEnd")

                .Parameters.Add("CodICQRF", SqlDbType.VarChar, 8)
                .Parameters("CodICQRF").Direction = ParameterDirection.Input
                .Parameters("CodICQRF").Value = dr("CodICQRF")

                ' The service's own ids go in as DocRwdId and RigaRwdId, with Riga passed as
                ' RigaRwd; no local document id is sent.
                .Parameters.Add("DocRwdId", SqlDbType.Int)
                .Parameters("DocRwdId").Direction = ParameterDirection.Input
                .Parameters("DocRwdId").Value = dr("DocId")

                .Parameters.Add("Anno", SqlDbType.SmallInt)
                .Parameters("Anno").Direction = ParameterDirection.Input
                .Parameters("Anno").Value = dr("Anno")

                .Parameters.Add("CodOperazione", SqlDbType.VarChar, 4)
                .Parameters("CodOperazione").Direction = ParameterDirection.Input
                .Parameters("CodOperazione").Value = dr("CodOperazione")

                .Parameters.Add("CodCauPlus", SqlDbType.VarChar, 4)
                .Parameters("CodCauPlus").Direction = ParameterDirection.Input
                .Parameters("CodCauPlus").Value = dr("CodCauPlus")

                .Parameters.Add("NumDoc", SqlDbType.Int)
                .Parameters("NumDoc").Direction = ParameterDirection.Input
                .Parameters("NumDoc").Value = dr("NumDoc")

                .Parameters.Add("DataDoc", SqlDbType.Int)
                .Parameters("DataDoc").Direction = ParameterDirection.Input
                .Parameters("DataDoc").Value = dr("DataDoc")

                .Parameters.Add("NumGiustificativo", SqlDbType.VarChar, 30)
                .Parameters("NumGiustificativo").Direction = ParameterDirection.Input
                .Parameters("NumGiustificativo").Value = dr("NumGiustificativo")

                .Parameters.Add("DataGiustificativo", SqlDbType.Int)
                .Parameters("DataGiustificativo").Direction = ParameterDirection.Input
                .Parameters("DataGiustificativo").Value = dr("DataGiustificativo")

                .Parameters.Add("CodCliente", SqlDbType.VarChar, 15)
                .Parameters("CodCliente").Direction = ParameterDirection.Input
                .Parameters("CodCliente").Value = dr("CodCliente")

                .Parameters.Add("CodFornitore", SqlDbType.VarChar, 15)
                .Parameters("CodFornitore").Direction = ParameterDirection.Input
                .Parameters("CodFornitore").Value = dr("CodFornitore")

                .Parameters.Add("CodCommittente", SqlDbType.VarChar, 15)
                .Parameters("CodCommittente").Direction = ParameterDirection.Input
                .Parameters("CodCommittente").Value = dr("CodCommittente")

                .Parameters.Add("RigaRwdId", SqlDbType.Int)
                .Parameters("RigaRwdId").Direction = ParameterDirection.Input
                .Parameters("RigaRwdId").Value = dr("RigaId")

                .Parameters.Add("Sezione", SqlDbType.SmallInt)
                .Parameters("Sezione").Direction = ParameterDirection.Input
                .Parameters("Sezione").Value = dr("Sezione")

                .Parameters.Add("RigaRwd", SqlDbType.SmallInt)
                .Parameters("RigaRwd").Direction = ParameterDirection.Input
                .Parameters("RigaRwd").Value = dr("Riga")

                .Parameters.Add("CodProdotto", SqlDbType.VarChar, 15)
                .Parameters("CodProdotto").Direction = ParameterDirection.Input
                .Parameters("CodProdotto").Value = dr("CodProdotto")

                .Parameters.Add("UmMaga", SqlDbType.VarChar, 3)
                .Parameters("UmMaga").Direction = ParameterDirection.Input
                .Parameters("UmMaga").Value = dr("UmMaga")

                ' QtMaga and QtPerdita both travel as decimal(18,5), each with its own unit,
                ' UmMaga and UmPerdita.
                .Parameters.Add("QtMaga", SqlDbType.Decimal)
                .Parameters("QtMaga").Direction = ParameterDirection.Input
                .Parameters("QtMaga").Precision = 18
                .Parameters("QtMaga").Scale = 5
                .Parameters("QtMaga").Value = dr("QtMaga")

                .Parameters.Add("UmPerdita", SqlDbType.VarChar, 3)
                .Parameters("UmPerdita").Direction = ParameterDirection.Input
                .Parameters("UmPerdita").Value = dr("UmPerdita")

                .Parameters.Add("QtPerdita", SqlDbType.Decimal)
                .Parameters("QtPerdita").Direction = ParameterDirection.Input
                .Parameters("QtPerdita").Precision = 18
                .Parameters("QtPerdita").Scale = 5
                .Parameters("QtPerdita").Value = dr("QtPerdita")

                .Parameters.Add("Lotto", SqlDbType.VarChar, 30)
                .Parameters("Lotto").Direction = ParameterDirection.Input
                .Parameters("Lotto").Value = dr("Lotto")

                .ExecuteNonQuery()


              End With
            End Using
          Next
        End Using
      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncPlusInsDoc (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSyncPlusInsDoc (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Pulls deletions from the service and passes each row's DocId to sp_Doc_ReWiDeDel as DocRwdId,
  ''' the same key that sp_Doc_ReWiDeIns receives for pulled documents.
  ''' </summary>
  Private Sub SyncPlusDelDoc(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncPlusDelDoc (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' *****************************
        ' **** Imposta web service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Doc
        ' *****************************
        Dim dt As DataTable = ReWiDeWs.PlusDelDoc(CodUtente, PswUtente, CodDominio, CodAzienda)
        If dt.Rows.Count = 0 Then
          Exit Do
        End If

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          For Each dr As DataRow In dt.Rows
            Using SqlCommand As New SqlCommand("sp_Doc_ReWiDeDel", SqlConnection)
              SqlCommand.CommandType = CommandType.StoredProcedure

              With SqlCommand
                .Parameters.Add("DocRwdId", SqlDbType.Int)
                .Parameters("DocRwdId").Direction = ParameterDirection.Input
                .Parameters("DocRwdId").Value = dr("DocId")

                .ExecuteNonQuery()

              End With
            End Using
          Next
        End Using
      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncPlusDelDoc (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSyncPlusDelDoc (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Pulls updates for transport documents. Each row is keyed by DocPlusId and carries NumMvv and
  ''' MarcaTemp, which sp_Doc_ReWiDeUpdMvv applies.
  ''' </summary>
  Private Sub SyncPlusUpdMvv(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncPlusUpdMvv (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' *****************************
        ' **** Imposta ReWiDeWeb service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** Doc
        ' *****************************
        Dim dt As DataTable = ReWiDeWs.PlusUpdMvv(CodUtente, PswUtente, CodDominio, CodAzienda)
        If dt.Rows.Count = 0 Then
          Exit Do
        End If

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          For Each dr As DataRow In dt.Rows
            Using SqlCommand As New SqlCommand("sp_Doc_ReWiDeUpdMvv", SqlConnection)
              SqlCommand.CommandType = CommandType.StoredProcedure

              With SqlCommand
                ' NumMvv and MarcaTemp are varchar(30) each; longer values are cut to 30
                ' characters.
                .Parameters.Add("DocPlusId", SqlDbType.Int)
                .Parameters("DocPlusId").Direction = ParameterDirection.Input
                .Parameters("DocPlusId").Value = dr("DocPlusId")

                .Parameters.Add("NumMvv", SqlDbType.VarChar, 30)
                .Parameters("NumMvv").Direction = ParameterDirection.Input
                .Parameters("NumMvv").Value = dr("NumMvv")

                .Parameters.Add("MarcaTemp", SqlDbType.VarChar, 30)
                .Parameters("MarcaTemp").Direction = ParameterDirection.Input
                .Parameters("MarcaTemp").Value = dr("MarcaTemp")

                .ExecuteNonQuery()

              End With
            End Using
          Next
        End Using
      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncPlusUpdMvv (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSyncPlusUpdMvv (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Pulls parameter rows and applies each through sp_ParamRwd_ReWiDeUpd. Both dates go as int,
  ''' with the service's SianProdData and SianTestData passed as DSianProd and DSianTest.
  ''' </summary>
  Private Sub SyncPlusParamRwd(Url As String, CodUtente As String, PswUtente As String, CodDominio As String, CodAzienda As String)
    If m_Debug Then WriteLogEntry("ReWiDeSyncPlusParamRwd (" & m_Azienda.NomeDb & ") - Start")

    Try
      Do
        ' *****************************
        ' **** Imposta ReWiDeWeb service
        ' *****************************
        Dim ReWiDeWs As New ReWiDe.ReWiDeWs
        ImpostaWs(ReWiDeWs, Url)

        ' *****************************
        ' **** ParamRwd
        ' *****************************
        Dim dt As DataTable = ReWiDeWs.PlusParamRwd(CodUtente, PswUtente, CodDominio, CodAzienda)
        If dt.Rows.Count = 0 Then
          Exit Do
        End If

        Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
          SqlConnection.Open()

          For Each dr As DataRow In dt.Rows
            Using SqlCommand As New SqlCommand("sp_ParamRwd_ReWiDeUpd", SqlConnection)
              SqlCommand.CommandType = CommandType.StoredProcedure

              With SqlCommand
                .Parameters.Add("DSianProd", SqlDbType.Int)
                .Parameters("DSianProd").Direction = ParameterDirection.Input
                .Parameters("DSianProd").Value = dr("SianProdData")

                .Parameters.Add("DSianTest", SqlDbType.Int)
                .Parameters("DSianTest").Direction = ParameterDirection.Input
                .Parameters("DSianTest").Value = dr("SianTestData")

                .ExecuteNonQuery()

              End With
            End Using
          Next
        End Using
      Loop
    Catch ex As Exception
      WriteError("ReWiDeSyncPlusParamRwd (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
    If m_Debug Then WriteLogEntry("ReWiDeSyncPlusParamRwd (" & m_Azienda.NomeDb & ") - End")
  End Sub

  ''' <summary>
  ''' Records each accepted entry by calling sp_ReWiDeSync_Commit with its SyncId, one call per row
  ''' on one connection. It runs only after a call the service accepted. A failure part way leaves
  ''' the earlier entries committed and the rest queued for a later cycle.
  ''' </summary>
  Private Sub SyncCommit(ByRef ReWiDeSync As DataTable)
    Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
      SqlConnection.Open()
      ' The method only reads the rows, so ByRef on the table has no effect.
      For Each dr As DataRow In ReWiDeSync.Rows
        Using SqlCommand As New SqlCommand("sp_ReWiDeSync_Commit", SqlConnection)
          SqlCommand.CommandType = CommandType.StoredProcedure

          With SqlCommand
            .Parameters.Add("SyncId", SqlDbType.Int)
            .Parameters("SyncId").Direction = ParameterDirection.Input
            .Parameters("SyncId").Value = dr("SyncId")

            .ExecuteNonQuery()

          End With
        End Using
      Next
    End Using
  End Sub

  ''' <summary>
  ''' Prepares a proxy for one call. It sets TLS 1.2, the endpoint, the authentication value and a
  ''' ten-minute timeout. Assigning SecurityProtocol replaces the process-wide protocol list rather
  ''' than adding to it, so every later outgoing connection in the process is limited to TLS 1.2.
  ''' </summary>
  Private Sub ImpostaWs(ByRef ReWiDeWs As ReWiDe.ReWiDeWs, Url As String)
    ' *****************************
    ' *** Abilita TLS 1.2
    ' *****************************
    System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

    ' *****************************
    ' **** Imposta ReWiDeWeb service
    ' *****************************
    Dim ReWiDeWsAuth As New ReWiDe.ReWiDeWsAuthentication With
    {
      .UserName = "WS_USERNAME_PLACEHOLDER",
      .Password = "WS_PASSWORD_PLACEHOLDER"
    }

    With ReWiDeWs
      ' The stored Url must be the service's base address without the page; a base ending in a
      ' slash gives a double slash before ReWiDeWs.asmx.
      .Url = Url + "/ReWiDeWs.asmx"
      ' The fixed credentials built above travel as the proxy's authentication value. They are
      ' separate from the per-company CodUtente and PswUtente that each operation takes as
      ' arguments.
      .ReWiDeWsAuthenticationValue = ReWiDeWsAuth
      ' 10 * 60 * 1000 = 600,000 milliseconds, which allows ten minutes per call.
      .Timeout = 10 * 60 * 1000
    End With
  End Sub

  ''' <summary>
  ''' Logs the message, then mails it using the company's SMTP profile when one is configured, or
  ''' else the defaults set below.
  ''' </summary>
  Private Sub WriteError(Messaggio As String)
    Dim SmtpUser As String = ""

    ' These defaults apply when no company profile is found. A row from sp_SmtpUsers_Key replaces
    ' all of them except MailTo, which always keeps this value.
    Dim MailServer As String = "smtp.mailhost.example"
    Dim MailUser As String = "service@mailhost.example"
    Dim MailPassword As String = "MAIL_PASSWORD_PLACEHOLDER"
    Dim MailFrom As String = "service@mailhost.example"
    Dim MailTo As String = "support@helpdesk.example"
    Dim MailPort As Int16 = 0
    Dim MailSsl As Boolean = False
    Dim MailImpSsl As Boolean = False
    Dim MailProtocol As String = ""

    ' The log entry is written first, so the message is kept even if the mail lookup or sending
    ' fails. Those steps have no handler here, and WriteError is called from catch blocks, so an
    ' exception here leaves the step and reaches ReWiDeSync's caller, skipping the remaining
    ' steps.
    WriteLogEntry(Messaggio)

    ' *************************************************************
    ' *** Legge Smtp del cliente
    ' *************************************************************
    Using SqlConnection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
      SqlConnection.Open()

      ' The same procedure that supplies the service credentials also holds SmtpUser, so an error
      ' mail needs a reachable company database.
      Using SqlCommand As New SqlCommand("sp_ParamRwd_Key", SqlConnection)
        SqlCommand.CommandType = CommandType.StoredProcedure
        SqlCommand.CommandTimeout = m_Azienda.CommandTimeout

        Dim SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
        ' Only SmtpUser is read here; when it is missing or blank, the mail goes out with the
        ' defaults above.
        If SqlDataReader.Read Then
          SmtpUser = SqlDataReader("SmtpUser").ToString.Trim
        End If
        SqlDataReader.Close()
      End Using
    End Using

    ' *************************************************************
    ' *** Cerca i dati per invio mail
    ' *************************************************************
    If Not String.IsNullOrEmpty(SmtpUser) Then
      ' The profile lives in another database. "Database=Plus;" is appended to ConnectionString,
      ' which therefore has to end with a separator for the result to parse.
      Using SqlConnection As New SqlConnection(m_Azienda.ConnectionString + "Database=Plus;")
        SqlConnection.Open()

        Using SqlCommand As New SqlCommand("sp_SmtpUsers_Key", SqlConnection)
          SqlCommand.CommandType = CommandType.StoredProcedure
          SqlCommand.CommandTimeout = m_Azienda.CommandTimeout

          ' SmtpUser is sent as varchar(3), so a longer code is cut to three characters.
          SqlCommand.Parameters.Add("SmtpUser", SqlDbType.VarChar, 3)
          SqlCommand.Parameters("SmtpUser").Direction = ParameterDirection.Input
          SqlCommand.Parameters("SmtpUser").Value = SmtpUser

          Dim SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
          If SqlDataReader.Read Then
            MailServer = SqlDataReader("MailServer").ToString.Trim
            MailFrom = SqlDataReader("MailFrom").ToString.Trim
            MailUser = SqlDataReader("MailUser").ToString.Trim
            MailPassword = SqlDataReader("MailPassword").ToString.Trim
            ' The port and the two SSL flags are assigned without a null check, so a NULL in any
            ' of them raises an error here.
            MailPort = SqlDataReader("MailPort")
            MailSsl = SqlDataReader("MailSsl")
            MailImpSsl = SqlDataReader("MailImpSsl")
            MailProtocol = SqlDataReader("MailProtocol").ToString.Trim
          End If
          SqlDataReader.Close()
        End Using
      End Using
    End If

    ' A message ending with the framework's localized text for an unreachable remote server is
    ' logged but not mailed, so a service outage leaves only log entries.
    If Not Messaggio.EndsWith("Impossibile effettuare la connessione al server remoto.") Then
      ' The subject is fixed; the body is the message itself, which already carries the step name
      ' and the database name.
      GoPlusServiceModule.MailSendMessage(m_Azienda, MailServer, MailUser, MailPassword, MailPort, MailSsl, MailImpSsl, MailProtocol, MailFrom, MailTo, "", "", "ReWiDe Errore GoPlusService", Messaggio, "", "", 0)
    End If
  End Sub

  ''' <summary>
  ''' The call on the stored object is late-bound; when no object is stored, the message is dropped
  ''' without notice.
  ''' </summary>
  Private Sub WriteLogEntry(Message As String)
    If m_MeEventLog IsNot Nothing Then
      m_MeEventLog.WriteEntry(Message)
    End If
  End Sub
#End Region

End Class
