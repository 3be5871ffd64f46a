' Mails a report of received invoices that have a decorrenza termini notification, sends error and
' notice mails, loads signing certificates, sets up the FatSdi web service proxy and reads XML
' node text. The nested GoFatSdi class reads the single row of invoicing parameters returned by
' sp_ParamFat_Key into a name-to-value dictionary when it is constructed. ParamFat, ReadTx, ReadRx
' and most of the folder builders depend on that dictionary, while WriteTx and WriteTxMsg need
' only the company connection. Errors caught in the outer methods go to WriteError, which mails
' them with fixed SMTP settings rather than the company's own.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services
Imports System.Xml
Imports GoMailReport
Imports ARSS

Partial Public Class GoPlusServiceFatSdi

  '
  ' Mail dei Messaggi rx ndt
  '
  Public Sub MailMessaggiRxNdt()
    ' The GoFatSdi constructor reports a failed parameter read through MsgErrore instead of
    ' throwing, so it is checked here before any ParamFat call.
    Dim MsgErrore As String = ""
    Dim GoFatSdi As GoFatSdi = New GoFatSdi(m_Azienda, MsgErrore, False)
    ' A failed parameter load ends the run silently: no report is built and WriteError is not
    ' called.
    If Not String.IsNullOrEmpty(MsgErrore) Then
      Exit Sub
    End If

    Try
      ' The report is produced only when the receiving connector parameter equals "W". The SMTP
      ' sender and recipient parameters must also be non-blank, and ExistsRx must find pending
      ' rows for this key. Otherwise the method returns before any report work is done.
      If GoFatSdi.ParamFat("ConnettoreRx") <> "W" Then
        Exit Sub
      End If
      If String.IsNullOrEmpty(CStr(GoFatSdi.ParamFat("SmtpUserMsg"))) Then
        Exit Sub
      End If
      If String.IsNullOrEmpty(CStr(GoFatSdi.ParamFat("MailToMsgRx"))) Then
        Exit Sub
      End If
      If Not GoFatSdi.ExistsRx(eFatSdiKeyRx.MailMessaggiNdt) Then
        Exit Sub
      End If

      Dim MailReport As New GoMailReport.GoMailReport
      ' The handler is attached before the query runs, so rows that GoMailReport passes through
      ' ReportHtmlRowQuery reach MailMessaggiRxNdt_ReportHtmlRowQuery while the HTML is being
      ' built.
      AddHandler MailReport.ReportHtmlRowQuery, AddressOf MailMessaggiRxNdt_ReportHtmlRowQuery
      Dim Subject = "Report delle Notifiche decorrenza termini relative alle fatture ricevute dal Sistema di Interscambio - " & m_Azienda.RagSoc

      MailReport.ConnectionString = m_Azienda.ConnectionString
      MailReport.DataBaseName = m_Azienda.NomeDb
      MailReport.TableWidth = "1200px"
      ' The column widths add up to the whole table: 10+5+25+20+15+15+5+5 = 100 percent. Any
      ' column added or resized must keep that total. Each first argument must match a column name
      ' returned by the report query.
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("YFat",         "Numero fattura",   "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DFat",         "Data fattura",     "5%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc",       "Ragione sociale",  "25%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Citta",        "Città",           "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("PartitaIva",   "ID fiscale",       "15%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("TotFattura",   "Importo Fattura",  "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "2", True, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DRicezione",   "Data ricezione",    "5%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
      MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("TRicezione",   "Ora ricezione",     "5%", GoMailReport.GoMailReportColumn.eVarType.VarTimeShort, "", False, "", "", False, "", False, "", 0))
      ' Defines the reportrowerr class in the mail's style sheet, so the row handler's CssClass
      ' argument can refer to it by name.
      MailReport.CssClassAdd(".reportrowerr {font-size: 12px; font-weight: normal; color: #ffffff; background-color: #ff0000;}")
      MailReport.TableTitleBackColor = "#cd853f"
      MailReport.TableTitleForeColor = "#ffffff"
      MailReport.TableRowBackColor = "#f7f7f7"
      MailReport.TableRowForeColor = "#000000"
      MailReport.Title = Subject

      ' The enum value is written as plain decimal digits through ToString("d"), so the query text
      ' becomes sp_FattureRx_Key 0, followed by that number. It uses the same key that ExistsRx
      ' checked above.
      MailReport.Query = "sp_FattureRx_Key 0, " & CInt(eFatSdiKeyRx.MailMessaggiNdt).ToString("d")
      MailReport.ReportHtmlExecuteQuery()
      ' The mail is sent only when the query produced at least one row. The subject is reused as
      ' the report title, so both read the same.
      If MailReport.QueryHtmlRowsCount <> 0 Then
        MailSend(m_Azienda, CStr(GoFatSdi.ParamFat("SmtpUserMsg")), "", CStr(GoFatSdi.ParamFat("MailToMsgRx")), "", "", Subject, MailReport.HtmlText, "", "", 0)
      End If

      ' The handler is detached so that the MailReport instance keeps no reference back to this
      ' object.
      RemoveHandler MailReport.ReportHtmlRowQuery, AddressOf MailMessaggiRxNdt_ReportHtmlRowQuery
    Catch ex As Exception
      ' The company database name is prefixed to the message so that mailed errors can be traced
      ' to a company.
      WriteError("FatSdi-MailMessaggiRxNdt (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Called with the current reader row. It passes the row's FatturaId to WriteRxNdt with the value
  ''' 1, so each invoice listed in the mail gets its record updated as it is reported. CssClass is
  ''' left unchanged.
  ''' </summary>
  Private Sub MailMessaggiRxNdt_ReportHtmlRowQuery(ByRef Reader As SqlClient.SqlDataReader, ByRef CssClass As String)
    Dim MsgErrore As String = ""
    ' NoReadParamFat is True here, so each row builds an instance without querying the parameters.
    ' That instance has an empty parameter dictionary and must not call ParamFat.
    Dim GoFatSdi As GoFatSdi = New GoFatSdi(m_Azienda, MsgErrore, True)
    Try
      GoFatSdi.WriteRxNdt(CInt(Reader("FatturaId")), 1)
    Catch ex As Exception
      ' An error on one row is mailed and swallowed, so the remaining rows and the report mail
      ' still go ahead.
      WriteError("FatSdi-MailMessaggiRxNdt_ReportHtmlRowQuery (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Returns an empty string on success, with NetCertificate set. On failure it returns the
  ''' exception message and leaves NetCertificate as the caller passed it. Callers therefore test
  ''' the returned string rather than the certificate.
  ''' </summary>
  Private Function ImpostaCertificato(ByVal FileKs As String, ByVal PasswordKs As String, ByRef NetCertificate As X509Certificate2) As String
    Try
      ' The Exportable flag lets the loaded private key be exported from the certificate object
      ' later.
      NetCertificate = New X509Certificate2(FileKs, PasswordKs, X509KeyStorageFlags.Exportable)
      Return ""
    Catch ex As Exception
      Return ex.Message
    End Try
  End Function

  ''' <summary>
  ''' Configures an existing proxy in place: it sets the endpoint, the authentication value and the
  ''' timeout. Url must be the service base address, because the page name is appended to it.
  ''' </summary>
  Private Sub ImpostaWs(ByRef FatSdiWeb As FatSdi.FatSdiWeb, ByVal Url As String)
    Dim Auth As FatSdi.FatSdiWebAuthentication = New FatSdi.FatSdiWebAuthentication()
    Auth.UserName = "<WS_USERNAME>"
    Auth.Password = "<WS_PASSWORD>"

    With FatSdiWeb
      ' Url must not end with a slash, or the combined address will contain a double slash before
      ' FatSdiWeb.asmx.
      .Url = Url & "/FatSdiWeb.asmx"
      .FatSdiWebAuthenticationValue = Auth
      ' The timeout is in milliseconds: 600000 / 1000 = 600 seconds, which is ten minutes per
      ' call.
      .Timeout = 600000
    End With
  End Sub

  ''' <summary>
  ''' Reads the sender and recipient addresses straight from sp_ParamFat_Key rather than through
  ''' GoFatSdi, then builds a mail according to the message code. Only ErroreCertificatoFirma fills
  ''' in the sender, recipient, subject and body. For any other code, MailSend is called with those
  ''' fields still set to empty strings.
  ''' </summary>
  Private Sub WriteMessaggio(ByVal CodMessaggio As eFatSdiCodMessaggio, ByVal DesMessaggio As String)
    Dim SmtpUser As String = ""
    Dim MailTo As String = ""
    Dim PasswordKs As String = ""

    Dim MailFrom As String = ""
    Dim MailTo1 As String = ""
    Dim MailSubj As String = ""
    Dim MailBody As String = ""
    Dim MailAttach As String = ""

    Try
      Using Conn As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
        Conn.Open()

        Using Cmd = New SqlClient.SqlCommand("sp_ParamFat_Key", Conn)
          Cmd.CommandType = CommandType.StoredProcedure

          Dim Reader As SqlClient.SqlDataReader = Cmd.ExecuteReader
          ' Only the first parameter row is read. If there is none, the addresses stay empty.
          If Reader.Read Then
            SmtpUser = Reader("SmtpUserMsg").ToString.Trim
            MailTo = Reader("MailToMsgTx").ToString.Trim
            PasswordKs = Reader("PasswordKs").ToString.Trim
          End If
          Reader.Close()
        End Using
      End Using

      Select Case CodMessaggio
        Case eFatSdiCodMessaggio.ErroreCertificatoFirma
          MailFrom = SmtpUser
          MailTo1 = MailTo
          MailSubj = "ERRORE NELLA LETTURA DEL CERTIFICATO DI FIRMA"
          ' The body uses br tags, so MailSend is expected to deliver it as HTML text.
          ' DesMessaggio is appended without any escaping.
          MailBody &= "Errore nella lettura del certificato di firma<br><br>"
          MailBody &= "Dettaglio errore: " & DesMessaggio

      End Select

      MailSend(m_Azienda, MailFrom, "", MailTo1, "", "", MailSubj, MailBody, MailAttach, "", 0)

    Catch ex As Exception
      ' Exceptions from the parameter read or from the send are mailed through WriteError, which
      ' does not depend on the company mail parameters.
      WriteError("FatSdiMessaggio (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
    End Try
  End Sub

  '
  ' WriteError
  '
  Private Sub WriteError(ByVal Messaggio As String)
    ' The server, account and recipient are fixed here instead of coming from the company
    ' parameters. Errors can therefore be reported even when those parameters cannot be read.
    Dim SmtpServer As String = "smtp.mailservice.example"
    Dim SmtpUser As String = "service@mailservice.example"
    Dim SmtpPassword As String = "<SMTP_PASSWORD>"
    Dim MailFrom As String = "service@mailservice.example"
    Dim MailTo As String = "support@mailservice.example"
    Dim UserAuthMode As Short = 0
    Dim SmtpSSL As Boolean = False
    Dim UseDefaultCredentials As Boolean = False
    Dim SmtpDomain As String = ""

    MailSendMessage(m_Azienda, SmtpServer, SmtpUser, SmtpPassword, UserAuthMode, SmtpSSL, UseDefaultCredentials, SmtpDomain, MailFrom, MailTo, "", "", "FatSdi Errore GoPlusService", Messaggio, "", "", 0)
  End Sub

  '
  ' WriteLogEntry
  '
  Private Sub WriteLogEntry(ByVal Message As String)
    ' When no event log has been assigned, the message is dropped without an error.
    If m_MeEventLog IsNot Nothing Then
      m_MeEventLog.WriteEntry(Message)
    End If
  End Sub

  ''' <summary>
  ''' Evaluates the XPath relative to Node and returns the trimmed inner text, or an empty string
  ''' when no node matches. Node is passed ByRef but is never reassigned.
  ''' </summary>
  Private Function GetSingleNodeValue(ByRef Node As XmlNode, ByVal NodePath As String) As String
    If Not Node.SelectSingleNode(NodePath) Is Nothing Then
      ' Each listed character sequence is replaced with the single apostrophe or accented vowel
      ' shown next to it. The apostrophe sequence is three characters long and each vowel sequence
      ' is two. Any other sequence passes through unchanged.
      GetSingleNodeValue = Node.SelectSingleNode(NodePath).InnerText.Trim() _
        .Replace(Chr(226) & Chr(128) & Chr(153), "'") _
        .Replace(Chr(195) & Chr(160), "à") _
        .Replace(Chr(195) & Chr(168), "è") _
        .Replace(Chr(195) & Chr(178), "ò") _
        .Replace(Chr(195) & Chr(185), "ù")
    Else
      GetSingleNodeValue = ""
    End If
  End Function

  Partial Private Class GoFatSdi

    ''' <summary>
    ''' This is the company whose connection strings, folders and VAT number all reads, writes and
    ''' paths use.
    ''' </summary>
    Private m_Azienda As GoAzienda
    ''' <summary>
    ''' Holds one entry per column of the first sp_ParamFat_Key row, keyed by column name. It is
    ''' empty when the read was skipped, returned no row or failed before its first Add.
    ''' </summary>
    Private m_ParamFat As Dictionary(Of String, Object)

    ''' <summary>
    ''' Never throws for a database error. MsgErrore comes back empty on success and holds the
    ''' exception message on failure, so callers must check it before using ParamFat.
    ''' </summary>
    Public Sub New(ByRef Azienda As GoAzienda, ByRef MsgErrore As String, Optional ByVal NoReadParamFat As Boolean = False)
      m_Azienda = Azienda
      m_ParamFat = New Dictionary(Of String, Object)
      MsgErrore = ""
      ' With NoReadParamFat set, no query runs and the dictionary stays empty. Only methods that
      ' do not read parameters can then be used.
      If NoReadParamFat Then
        Exit Sub
      End If
      Try
        Using Conn As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
          Conn.Open()

          Using Cmd = New SqlClient.SqlCommand("sp_ParamFat_Key", Conn)
            Cmd.CommandType = CommandType.StoredProcedure

            Dim Reader As SqlClient.SqlDataReader = Cmd.ExecuteReader
            If Reader.Read Then
              ' Every column is copied with its raw value, including DBNull. If the procedure
              ' returns two columns with the same name, Add throws, and the error ends up in
              ' MsgErrore.
              For IndexHdr As Short = 0 To Reader.FieldCount - 1
                m_ParamFat.Add(Reader.GetName(IndexHdr), Reader.GetValue(IndexHdr))
              Next
            End If
            Reader.Close()
          End Using
        End Using

      Catch ex As Exception
        ' A failure partway through the loop leaves the dictionary holding the columns copied
        ' before the error.
        MsgErrore = ex.Message
      End Try
    End Sub

    ''' <summary>
    ''' String values are returned trimmed; any other value, such as a number or DBNull, is returned
    ''' unchanged. A name that is not in the dictionary raises KeyNotFoundException from the
    ''' indexer.
    ''' </summary>
    Public Function ParamFat(ByVal Name As String) As Object
      If TypeOf m_ParamFat(Name) Is String Then
        Return m_ParamFat(Name).ToString.Trim
      Else
        Return m_ParamFat(Name)
      End If
    End Function

    ''' <summary>
    ''' Each pass starts searching just after the previous hit, beginning from -1 + 1 = 0. The
    ''' result is therefore the position of the Count-th occurrence when it exists. For "a;b;c" with
    ''' ";" and Count 2, the first pass returns 1 and the second returns 3. A Count of 0 or less
    ''' skips the loop and returns -1.
    ''' </summary>
    Public Function IndexOfChar(ByVal Value As String, ByVal CharToFind As Char, ByVal Count As Short) As Short
      IndexOfChar = -1
      For i As Short = 0 To Count - 1
        IndexOfChar = Value.IndexOf(CharToFind, IndexOfChar + 1)
      Next
    End Function

    ''' <summary>
    ''' Packs the date into an eight-digit YYYYMMDD integer. Month 3 and day 7 add 3*100 + 7 = 307
    ''' to year*10000, so the last four digits read 0307.
    ''' </summary>
    Public Function DateToGoData(ByVal Value As Date) As Integer
      Return Value.Year * 10000 + Value.Month * 100 + Value.Day
    End Function

    ''' <summary>
    ''' Builds root, then year, then month under the PathTx or PathRx parameter. The year is the
    ''' GoDataToAnno value padded to four digits and the month is the GoDataToMese value padded to
    ''' two. Missing folders are created on the way, so the returned folder always exists.
    ''' </summary>
    Public Function GetPathTxRx(ByVal PathTx As Boolean, ByVal DPath As Integer) As String
      GetPathTxRx = ""

      If PathTx Then
        GetPathTxRx = m_ParamFat("PathTx").ToString.Trim
      Else
        GetPathTxRx = m_ParamFat("PathRx").ToString.Trim
      End If
      ' Directory.CreateDirectory also creates any missing parent folders, so a root that does not
      ' exist yet is created here together with the year folder.
      GetPathTxRx = Path.Combine(GetPathTxRx, GoDataToAnno(DPath).ToString("D4"))
      If Not Directory.Exists(GetPathTxRx) Then
        Directory.CreateDirectory(GetPathTxRx)
      End If
      ' D2 padding keeps month folders sorting in numeric order. For example, a month value of 3
      ' becomes "03".
      GetPathTxRx = Path.Combine(GetPathTxRx, GoDataToMese(DPath).ToString("D2"))
      If Not Directory.Exists(GetPathTxRx) Then
        Directory.CreateDirectory(GetPathTxRx)
      End If
    End Function

    ''' <summary>
    ''' Builds the folder PathBackup, then the company VAT number, then TX or RX, then the
    ''' four-digit year and the two-digit month. PathBackup is read through ParamFat, so it is
    ''' trimmed and needs the parameters to be loaded.
    ''' </summary>
    Public Function GetPathTxRxBackup(ByVal PathTx As Boolean, ByVal DPath As Integer) As String
      GetPathTxRxBackup = Path.Combine(CStr(ParamFat("PathBackup")), m_Azienda.PartitaIva)
      If PathTx Then
        GetPathTxRxBackup = Path.Combine(GetPathTxRxBackup, "TX")
      Else
        GetPathTxRxBackup = Path.Combine(GetPathTxRxBackup, "RX")
      End If
      ' Creating the year folder also creates the VAT-number and TX/RX folders above it if they
      ' are missing.
      GetPathTxRxBackup = Path.Combine(GetPathTxRxBackup, GoDataToAnno(DPath).ToString("D4"))
      If Not Directory.Exists(GetPathTxRxBackup) Then
        Directory.CreateDirectory(GetPathTxRxBackup)
      End If
      GetPathTxRxBackup = Path.Combine(GetPathTxRxBackup, GoDataToMese(DPath).ToString("D2"))
      If Not Directory.Exists(GetPathTxRxBackup) Then
        Directory.CreateDirectory(GetPathTxRxBackup)
      End If
    End Function

    ''' <summary>
    ''' Follows the same layout as GetPathTxRxBackup, but under the BackupFE folder of the company's
    ''' program directory. It reads no invoicing parameter, so it also works on an instance built
    ''' with NoReadParamFat.
    ''' </summary>
    Public Function GetPathTxRxBackupPrg(ByVal PathTx As Boolean, ByVal DPath As Integer) As String
      GetPathTxRxBackupPrg = Path.Combine(m_Azienda.DirProgrammi, "BackupFE", m_Azienda.PartitaIva)
      If PathTx Then
        GetPathTxRxBackupPrg = Path.Combine(GetPathTxRxBackupPrg, "TX")
      Else
        GetPathTxRxBackupPrg = Path.Combine(GetPathTxRxBackupPrg, "RX")
      End If
      GetPathTxRxBackupPrg = Path.Combine(GetPathTxRxBackupPrg, GoDataToAnno(DPath).ToString("D4"))
      If Not Directory.Exists(GetPathTxRxBackupPrg) Then
        Directory.CreateDirectory(GetPathTxRxBackupPrg)
      End If
      GetPathTxRxBackupPrg = Path.Combine(GetPathTxRxBackupPrg, GoDataToMese(DPath).ToString("D2"))
      If Not Directory.Exists(GetPathTxRxBackupPrg) Then
        Directory.CreateDirectory(GetPathTxRxBackupPrg)
      End If
    End Function

    ''' <summary>
    ''' Follows the same year and month layout as GetPathTxRx, rooted at the PathExportTx or
    ''' PathExportRx parameter instead.
    ''' </summary>
    Public Function GetPathTxRxExport(ByVal PathTx As Boolean, ByVal DPath As Integer) As String
      GetPathTxRxExport = ""

      If PathTx Then
        GetPathTxRxExport = m_ParamFat("PathExportTx").ToString.Trim
      Else
        GetPathTxRxExport = m_ParamFat("PathExportRx").ToString.Trim
      End If
      GetPathTxRxExport = Path.Combine(GetPathTxRxExport, GoDataToAnno(DPath).ToString("D4"))
      If Not Directory.Exists(GetPathTxRxExport) Then
        Directory.CreateDirectory(GetPathTxRxExport)
      End If
      GetPathTxRxExport = Path.Combine(GetPathTxRxExport, GoDataToMese(DPath).ToString("D2"))
      If Not Directory.Exists(GetPathTxRxExport) Then
        Directory.CreateDirectory(GetPathTxRxExport)
      End If
    End Function

#Region "FattureTx"

    ''' <summary>
    ''' Returns the first row of sp_FattureTx_KeyExt as a column-name-to-value dictionary, or an
    ''' empty dictionary when no row matches. Callers should test Count or ContainsKey before
    ''' reading fields. Which of the optional keys select the row is up to the stored procedure.
    ''' </summary>
    Public Function ReadTx(Optional ByVal FatturaId As Integer = 0, Optional ByVal FatturaIdSrv As Integer = 0, Optional ByVal NomeFlusso As String = "") As Dictionary(Of String, Object)
      ReadTx = New Dictionary(Of String, Object)

      Using Conn As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
        Conn.Open()

        Using Cmd = New SqlClient.SqlCommand("sp_FattureTx_KeyExt", Conn)
          Cmd.CommandType = CommandType.StoredProcedure

          With Cmd
            .Parameters.Add("FatturaId", SqlDbType.Int)
            .Parameters("FatturaId").Direction = ParameterDirection.Input
            .Parameters("FatturaId").Value = FatturaId

            .Parameters.Add("FatturaIdSrv", SqlDbType.Int)
            .Parameters("FatturaIdSrv").Direction = ParameterDirection.Input
            .Parameters("FatturaIdSrv").Value = FatturaIdSrv

            .Parameters.Add("CodTrasmittente", SqlDbType.VarChar, 11)
            .Parameters("CodTrasmittente").Direction = ParameterDirection.Input
            ' CodTrasmittente comes from the loaded parameters, so this method fails with
            ' KeyNotFoundException on an instance built with NoReadParamFat.
            .Parameters("CodTrasmittente").Value = ParamFat("CodTrasmittente")

            .Parameters.Add("NomeFlusso", SqlDbType.VarChar, 20)
            .Parameters("NomeFlusso").Direction = ParameterDirection.Input
            .Parameters("NomeFlusso").Value = NomeFlusso

          End With

          Dim Reader As SqlClient.SqlDataReader = Cmd.ExecuteReader
          If Reader.Read Then
            For IndexHdr As Short = 0 To Reader.FieldCount - 1
              ReadTx.Add(Reader.GetName(IndexHdr), Reader.GetValue(IndexHdr))
            Next
          End If
          Reader.Close()
        End Using
      End Using
    End Function

    ''' <summary>
    ''' Follows the same pattern as ReadTx, for received invoices through sp_FattureRx_KeyExt. It
    ''' has no file-name key and also needs CodTrasmittente from the loaded parameters.
    ''' </summary>
    Public Function ReadRx(Optional ByVal FatturaId As Integer = 0, Optional ByVal FatturaIdSrv As Integer = 0) As Dictionary(Of String, Object)
      ReadRx = New Dictionary(Of String, Object)

      Using Conn As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
        Conn.Open()

        Using Cmd = New SqlClient.SqlCommand("sp_FattureRx_KeyExt", Conn)
          Cmd.CommandType = CommandType.StoredProcedure

          With Cmd
            .Parameters.Add("FatturaId", SqlDbType.Int)
            .Parameters("FatturaId").Direction = ParameterDirection.Input
            .Parameters("FatturaId").Value = FatturaId

            .Parameters.Add("FatturaIdSrv", SqlDbType.Int)
            .Parameters("FatturaIdSrv").Direction = ParameterDirection.Input
            .Parameters("FatturaIdSrv").Value = FatturaIdSrv

            .Parameters.Add("CodTrasmittente", SqlDbType.VarChar, 11)
            .Parameters("CodTrasmittente").Direction = ParameterDirection.Input
            .Parameters("CodTrasmittente").Value = ParamFat("CodTrasmittente")

          End With

          Dim Reader As SqlClient.SqlDataReader = Cmd.ExecuteReader
          If Reader.Read Then
            For IndexHdr As Short = 0 To Reader.FieldCount - 1
              ReadRx.Add(Reader.GetName(IndexHdr), Reader.GetValue(IndexHdr))
            Next
          End If
          Reader.Close()
        End Using
      End Using
    End Function

    ''' <summary>
    ''' Every parameter is always sent, including those left at their default of -1 or an empty
    ''' string. sp_FattureTx_Write therefore receives the full set on every call and has to tell
    ''' default values apart from real ones. The method uses only the company connection, so it
    ''' works without loaded parameters.
    ''' </summary>
    Public Sub WriteTx(ByVal FatturaId As Integer, Optional ByVal FatturaIdSrv As Integer = -1, Optional ByVal FatturaIdZip As Integer = -1, Optional ByVal TpFirma As String = "", Optional ByVal TpInvio As String = "", Optional ByVal Stato As Short = -1, Optional ByVal NomeFlusso As String = "", Optional ByVal NomeFile As String = "", Optional ByVal NomeFileSrv As String = "", Optional ByVal FileLen As Integer = -1, Optional ByVal Firmato As Short = -1, Optional ByVal Zippato As Short = -1, Optional ByVal NoInvio As Short = -1, Optional ByVal IdentificativoSdI As String = "", Optional ByVal DRicezione As Integer = -1, Optional ByVal TRicezione As Integer = -1, Optional ByVal Errore As String = "", Optional ByVal Esito As String = "", Optional ByVal GeneraPdf As Short = -1, Optional ByVal EventoNext As Short = -1, Optional ByVal MailCmc As Short = -1, Optional ByVal MailCli As Short = -1, Optional ByVal MailExt As Short = -1)
      Using Conn As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
        Conn.Open()

        Using Cmd = New SqlClient.SqlCommand("sp_FattureTx_Write", Conn)
          Cmd.CommandType = CommandType.StoredProcedure
          ' Unlike the read methods, the writes use the company's configured command timeout
          ' rather than the SqlCommand default.
          Cmd.CommandTimeout = m_Azienda.CommandTimeout

          With Cmd
            .Parameters.Add("FatturaId", SqlDbType.Int)
            .Parameters("FatturaId").Direction = ParameterDirection.Input
            .Parameters("FatturaId").Value = FatturaId

            .Parameters.Add("FatturaIdSrv", SqlDbType.Int)
            .Parameters("FatturaIdSrv").Direction = ParameterDirection.Input
            .Parameters("FatturaIdSrv").Value = FatturaIdSrv

            .Parameters.Add("FatturaIdZip", SqlDbType.Int)
            .Parameters("FatturaIdZip").Direction = ParameterDirection.Input
            .Parameters("FatturaIdZip").Value = FatturaIdZip

            .Parameters.Add("TpFirma", SqlDbType.Char, 1)
            .Parameters("TpFirma").Direction = ParameterDirection.Input
            .Parameters("TpFirma").Value = TpFirma

            .Parameters.Add("TpInvio", SqlDbType.Char, 1)
            .Parameters("TpInvio").Direction = ParameterDirection.Input
            .Parameters("TpInvio").Value = TpInvio

            .Parameters.Add("Stato", SqlDbType.SmallInt)
            .Parameters("Stato").Direction = ParameterDirection.Input
            .Parameters("Stato").Value = Stato

            .Parameters.Add("NomeFlusso", SqlDbType.VarChar, 20)
            .Parameters("NomeFlusso").Direction = ParameterDirection.Input
            .Parameters("NomeFlusso").Value = NomeFlusso

            .Parameters.Add("NomeFile", SqlDbType.VarChar, 30)
            .Parameters("NomeFile").Direction = ParameterDirection.Input
            .Parameters("NomeFile").Value = NomeFile

            .Parameters.Add("NomeFileSrv", SqlDbType.VarChar, 30)
            .Parameters("NomeFileSrv").Direction = ParameterDirection.Input
            .Parameters("NomeFileSrv").Value = NomeFileSrv

            .Parameters.Add("FileLen", SqlDbType.Int)
            .Parameters("FileLen").Direction = ParameterDirection.Input
            .Parameters("FileLen").Value = FileLen

            .Parameters.Add("Firmato", SqlDbType.SmallInt)
            .Parameters("Firmato").Direction = ParameterDirection.Input
            .Parameters("Firmato").Value = Firmato

            .Parameters.Add("Zippato", SqlDbType.SmallInt)
            .Parameters("Zippato").Direction = ParameterDirection.Input
            .Parameters("Zippato").Value = Zippato

            .Parameters.Add("NoInvio", SqlDbType.SmallInt)
            .Parameters("NoInvio").Direction = ParameterDirection.Input
            .Parameters("NoInvio").Value = NoInvio

            ' The string parameters are declared with fixed sizes: 12 characters for
            ' IdentificativoSdI, 4 each for Errore and Esito, and 30 for the file names. Values
            ' sent here need to fit those sizes.
            .Parameters.Add("IdentificativoSdI", SqlDbType.VarChar, 12)
            .Parameters("IdentificativoSdI").Direction = ParameterDirection.Input
            .Parameters("IdentificativoSdI").Value = IdentificativoSdI

            .Parameters.Add("DRicezione", SqlDbType.Int)
            .Parameters("DRicezione").Direction = ParameterDirection.Input
            .Parameters("DRicezione").Value = DRicezione

            .Parameters.Add("TRicezione", SqlDbType.Int)
            .Parameters("TRicezione").Direction = ParameterDirection.Input
            .Parameters("TRicezione").Value = TRicezione

            .Parameters.Add("Errore", SqlDbType.VarChar, 4)
            .Parameters("Errore").Direction = ParameterDirection.Input
            .Parameters("Errore").Value = Errore

            .Parameters.Add("Esito", SqlDbType.VarChar, 4)
            .Parameters("Esito").Direction = ParameterDirection.Input
            .Parameters("Esito").Value = Esito

            .Parameters.Add("GeneraPdf", SqlDbType.SmallInt)
            .Parameters("GeneraPdf").Direction = ParameterDirection.Input
            .Parameters("GeneraPdf").Value = GeneraPdf

            .Parameters.Add("EventoNext", SqlDbType.SmallInt)
            .Parameters("EventoNext").Direction = ParameterDirection.Input
            .Parameters("EventoNext").Value = EventoNext

            .Parameters.Add("MailCmc", SqlDbType.SmallInt)
            .Parameters("MailCmc").Direction = ParameterDirection.Input
            .Parameters("MailCmc").Value = MailCmc

            .Parameters.Add("MailCli", SqlDbType.SmallInt)
            .Parameters("MailCli").Direction = ParameterDirection.Input
            .Parameters("MailCli").Value = MailCli

            .Parameters.Add("MailExt", SqlDbType.SmallInt)
            .Parameters("MailExt").Direction = ParameterDirection.Input
            .Parameters("MailExt").Value = MailExt
          End With
          ' No result is read back, so the caller cannot tell from this method whether a row was
          ' changed.
          Cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    '
    ' Messaggi Tx
    '
    Public Sub WriteTxMsg(ByVal FatturaId As Integer, ByVal TpMsg As String, Optional ByVal MailMsg As Short = -1)
      ' Sends the invoice id, a two-character message type and the mail flag to
      ' sp_FattureTxMsg_Write. MailMsg defaults to -1 and is always sent, in the same way as the
      ' optional values in WriteTx.
      Using Conn As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
        Conn.Open()
        Using Cmd = New SqlClient.SqlCommand("sp_FattureTxMsg_Write", Conn)
          Cmd.CommandType = CommandType.StoredProcedure
          Cmd.CommandTimeout = m_Azienda.CommandTimeout

          With Cmd

            .Parameters.Add("FatturaId", SqlDbType.Int)
            .Parameters("FatturaId").Direction = ParameterDirection.Input
            .Parameters("FatturaId").Value = FatturaId

            .Parameters.Add("TpMsg", SqlDbType.Char, 2)
            .Parameters("TpMsg").Direction = ParameterDirection.Input
            .Parameters("TpMsg").Value = TpMsg

            .Parameters.Add("MailMsg", SqlDbType.SmallInt)
            .Parameters("MailMsg").Direction = ParameterDirection.Input
            .Parameters("MailMsg").Value = MailMsg

          End With
          Cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

#End Region

  End Class
End Class
