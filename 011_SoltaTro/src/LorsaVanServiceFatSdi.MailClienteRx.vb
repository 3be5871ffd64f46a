' Sends e-mails about electronic invoices exchanged with the Sistema di Interscambio. Each public
' method builds a GoFatSdi for the company in m_Azienda and returns silently unless its
' constructor leaves the outcome string empty and the required parameters are set. It then reads
' pending invoices from sp_FattureTx_Key or sp_FattureRx_Key using a numeric key. On the outgoing
' side, invoices or undelivered notices are forwarded to customers, with internal alerts on
' failure. On the incoming side, received invoices go to an internal address either as one HTML
' report table or as one XSL-rendered mail per invoice, and each invoice is marked through WriteTx
' or WriteRx.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Xml
Imports System.Xml.Xsl
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports it.infocert.dss.domain
Imports it.infocert.dss.spi.domain
Imports it.infocert.dss.util.dn
Imports System.Net.Mail
Imports GoMailReport
Imports System.IO.Compression
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Drawing


Partial Public Class GoPlusServiceFatSdi

#Region "MailInoltroCliente"
    ''' <summary>
    ''' Forwards each outgoing invoice returned for the MailInoltroCliente key to the customer's
    ''' address, with the PDF and/or XML file of the flow attached according to the invoice's
    ''' attachment type.
    ''' </summary>
    Public Sub MailInoltroCliente()
        ' The constructor reports problems through cEsitoFatSdi; any non-empty value skips the
        ' whole method without writing an error.
        Dim cEsitoFatSdi As String = "", FatSdi As New GoFatSdi(m_Azienda, cEsitoFatSdi, False)
        If cEsitoFatSdi = "" Then
            Try
                ' Each guard ends the run silently: the outgoing connector must be "W", and a
                ' sender account, subject template and body template must all be configured.
                If FatSdi.ParamFat("ConnettoreTx") <> "W" Then Exit Sub
                If String.IsNullOrEmpty(FatSdi.ParamFat("SmtpUserCli")) Then Exit Sub
                If String.IsNullOrEmpty(FatSdi.ParamFat("MailObjCli")) Then Exit Sub
                If String.IsNullOrEmpty(FatSdi.ParamFat("MailMsgCli")) Then Exit Sub
                ' A false result from ExistsTx ends the run before a database connection is
                ' opened.
                If Not FatSdi.ExistsTx(eFatSdiKeyTx.MailInoltroCliente) Then Exit Sub
                Using connection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                    connection.Open()
                    Using command As New SqlCommand("sp_FattureTx_Key", connection)
                        command.CommandType = CommandType.StoredProcedure
                        With command
                            ' Top is always False and NumKey selects the invoice set; the other
                            ' reader-based methods in this class send the same pair of parameters
                            ' with their own key.
                            .Parameters.Add("Top", SqlDbType.Bit)
                            .Parameters("Top").Direction = ParameterDirection.Input
                            .Parameters("Top").Value = False
                            .Parameters.Add("NumKey", SqlDbType.SmallInt)
                            .Parameters("NumKey").Direction = ParameterDirection.Input
                            .Parameters("NumKey").Value = eFatSdiKeyTx.MailInoltroCliente
                        End With
                        ' The connection and reader stay open for the whole loop, so every mail is
                        ' sent while the result set is still being read.
                        Dim ReaderFat As SqlDataReader = command.ExecuteReader
                        While ReaderFat.Read
                            ' Both templates are re-read from ParamFat on every row, so each
                            ' invoice starts from the unmodified text.
                            Dim Oggetto As String = FatSdi.ParamFat("MailObjCli")
                            Dim Messaggio As String = FatSdi.ParamFat("MailMsgCli")
                            ' Trim runs on the whole string after the replacement, not on YFat
                            ' alone: template " Fattura #NFT# " with YFat "12" becomes "Fattura
                            ' 12".
                            Oggetto = Oggetto.Replace("#NFT#", ReaderFat("YFat")).ToString.Trim
                            Oggetto = Oggetto.Replace("#DFT#", GoDataToText(ReaderFat("DFat")))
                            Oggetto = Oggetto.Replace("#IDSDI#", ReaderFat("IdentificativoSdI").ToString.Trim)
                            ' CRLF pairs become HTML line breaks, in the subject as well as the
                            ' body.
                            Oggetto = Oggetto.Replace(vbCrLf, "<br>")
                            Messaggio = Messaggio.Replace("#NFT#", ReaderFat("YFat")).ToString.Trim
                            Messaggio = Messaggio.Replace("#DFT#", GoDataToText(ReaderFat("DFat")))
                            Messaggio = Messaggio.Replace("#IDSDI#", ReaderFat("IdentificativoSdI").ToString.Trim)
                            Messaggio = Messaggio.Replace(vbCrLf, "<br>")
                            ' cFilePdf only holds the candidate path being tested; cFileXml ends
                            ' up as the attachment list passed to MailSendExt, and stays empty
                            ' when no file exists.
                            Dim cFilePdf As String = "", cFileXml As String = ""
                            ' "P" attaches the PDF and "X" the XML. "T" attaches both, XML first,
                            ' joined by ";": with NomeFlusso "F1" and both files present, the list
                            ' is "<dir>\F1.xml;<dir>\F1.pdf". Any other value sends no attachment.
                            Select Case ReaderFat("TpMailAttachPA").ToString
                                Case "P"                                    'pdf
                                    cFilePdf = Path.Combine(FatSdi.GetPathTxRx(True, ReaderFat("DFat")), ReaderFat("NomeFlusso") & ".pdf")
                                    If File.Exists(cFilePdf) Then
                                        cFileXml = cFilePdf
                                    End If
                                Case "X"                                    'xml
                                    cFilePdf = Path.Combine(FatSdi.GetPathTxRx(True, ReaderFat("DFat")), ReaderFat("NomeFlusso") & ".xml")
                                    If File.Exists(cFilePdf) Then
                                        cFileXml = cFilePdf
                                    End If
                                Case "T"                                    'tutti
                                    cFilePdf = Path.Combine(FatSdi.GetPathTxRx(True, ReaderFat("DFat")), ReaderFat("NomeFlusso") & ".xml")
                                    If File.Exists(cFilePdf) Then
                                        cFileXml = cFilePdf
                                    End If
                                    cFilePdf = Path.Combine(FatSdi.GetPathTxRx(True, ReaderFat("DFat")), ReaderFat("NomeFlusso") & ".pdf")
                                    If File.Exists(cFilePdf) Then
                                        cFileXml = cFileXml & IIf(String.IsNullOrEmpty(cFileXml), "", ";") & cFilePdf
                                    End If
                            End Select
                            ' Runs before the send, so the invoice record is written whatever the
                            ' mail outcome; this call and the one in MailMancataConsegnaCliente
                            ' differ only in which argument carries the 1.
                            FatSdi.WriteTx(ReaderFat("FatturaId"), -1, -1, "", "", -1, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, -1, -1, 1, -1)
                            ' The mail goes from SmtpUserCli to the invoice's MailToPA, with the
                            ' configured Cc and Ccn lists; a return value of 0 means success and
                            ' any other value is treated as an error code.
                            Dim ExitCode As Short = MailSendExt(m_Azienda, FatSdi.ParamFat("SmtpUserCli"), "", ReaderFat("MailToPA"), FatSdi.ParamFat("MailToCcCli"), FatSdi.ParamFat("MailToCcnCli"), Oggetto, Messaggio, cFileXml, "", 0)
                            If ExitCode = 0 Then        'completato
                                FatSdi.WriteLog("T", ReaderFat("FatturaId"), eFatSdiCodErrore.Messaggio, "La fattura è stata inviata al cliente: " & ReaderFat("MailToPA"))
                            Else                        'completato con errori
                                FatSdi.WriteLog("T", ReaderFat("FatturaId"), eFatSdiCodErrore.Mail, "Errore nell'invio della fattura al cliente: " & ReaderFat("MailToPA") & " - Codice errore: " & ExitCode.ToString)
                                ' Besides the invoice log, a failure alerts the internal address
                                ' MailToMsgTx through the SmtpUserMsg account, using the same text
                                ' as both subject and body.
                                MailSend(m_Azienda, FatSdi.ParamFat("SmtpUserMsg"), "", FatSdi.ParamFat("MailToMsgTx"), "", "", "ERRORE NELL'INVIO DELLA FATTURA AL CLIENTE: " & ReaderFat("MailToPA") & " - Codice errore: " & ExitCode.ToString, "ERRORE NELL'INVIO DELLA FATTURA AL CLIENTE: " & ReaderFat("MailToPA") & " - Codice errore: " & ExitCode.ToString, "", "", 0)
                            End If
                        End While
                        ' Reached only on a normal end of the loop; on an exception the Using
                        ' blocks still dispose the command and connection.
                        ReaderFat.Close()
                    End Using
                End Using
            Catch ex As Exception
                ' Any exception stops the remaining rows of this run, and the error line is tagged
                ' with the company database name.
                WriteError("FatSdi-MailInoltroCliente (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
            End Try
        End If
    End Sub

#End Region
#Region "MailMancataConsegnaCliente"
    ''' <summary>
    ''' Notifies customers of undelivered invoices returned for the MailMancataConsegnaCliente key,
    ''' appending an XSL rendering of the notification file to the body; no files are attached.
    ''' </summary>
    Public Sub MailMancataConsegnaCliente()
        Dim cEsitoFatSdi As String = "", FatSdi As New GoFatSdi(m_Azienda, cEsitoFatSdi, False)
        If cEsitoFatSdi = "" Then
            Try
                If FatSdi.ParamFat("ConnettoreTx") <> "W" Then Exit Sub
                If String.IsNullOrEmpty(FatSdi.ParamFat("SmtpUserCli")) Then Exit Sub
                ' Uses its own templates, but shares the customer sender account SmtpUserCli with
                ' MailInoltroCliente.
                If String.IsNullOrEmpty(FatSdi.ParamFat("MailObjCmc")) Then Exit Sub
                If String.IsNullOrEmpty(FatSdi.ParamFat("MailMsgCmc")) Then Exit Sub
                If Not FatSdi.ExistsTx(eFatSdiKeyTx.MailMancataConsegnaCliente) Then Exit Sub
                Using connection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                    connection.Open()
                    Using command As New SqlCommand("sp_FattureTx_Key", connection)
                        command.CommandType = CommandType.StoredProcedure
                        With command
                            .Parameters.Add("Top", SqlDbType.Bit)
                            .Parameters("Top").Direction = ParameterDirection.Input
                            .Parameters("Top").Value = False
                            .Parameters.Add("NumKey", SqlDbType.SmallInt)
                            .Parameters("NumKey").Direction = ParameterDirection.Input
                            .Parameters("NumKey").Value = eFatSdiKeyTx.MailMancataConsegnaCliente
                        End With
                        Dim ReaderFat As SqlDataReader = command.ExecuteReader
                        While ReaderFat.Read
                            Dim Oggetto As String = FatSdi.ParamFat("MailObjCmc")
                            Dim Messaggio As String = FatSdi.ParamFat("MailMsgCmc")
                            Oggetto = Oggetto.Replace("#NFT#", ReaderFat("YFat")).ToString.Trim
                            Oggetto = Oggetto.Replace("#DFT#", GoDataToText(ReaderFat("DFat")))
                            Oggetto = Oggetto.Replace("#IDSDI#", ReaderFat("IdentificativoSdI").ToString.Trim)
                            ' #DESMSG# is the only placeholder here that MailInoltroCliente does
                            ' not fill.
                            Oggetto = Oggetto.Replace("#DESMSG#", ReaderFat("DesMsg").ToString.Trim)
                            Oggetto = Oggetto.Replace(vbCrLf, "<br>")
                            Messaggio = Messaggio.Replace("#NFT#", ReaderFat("YFat")).ToString.Trim
                            Messaggio = Messaggio.Replace("#DFT#", GoDataToText(ReaderFat("DFat")))
                            Messaggio = Messaggio.Replace("#IDSDI#", ReaderFat("IdentificativoSdI").ToString.Trim)
                            Messaggio = Messaggio.Replace("#DESMSG#", ReaderFat("DesMsg").ToString.Trim)
                            Messaggio = Messaggio.Replace(vbCrLf, "<br>")
                            ' NomeFile is used as the complete file name inside the outgoing
                            ' folder for the invoice date, unlike NomeFlusso plus an extension in
                            ' MailInoltroCliente.
                            Dim cFileXml As String = Path.Combine(FatSdi.GetPathTxRx(True, ReaderFat("DFat")), ReaderFat("NomeFile"))
                            ' The stylesheet is chosen by message type: TpMsg "XX" loads
                            ' XSL\XX.xsl under m_DirProgrammi.
                            Dim cFileXsl As String = Path.Combine(m_DirProgrammi, "XSL", ReaderFat("TpMsg") & ".xsl")
                            Dim swResult As StringWriter = Nothing
                            ' If either file is missing, swResult stays Nothing and the body is
                            ' only the filled template.
                            If File.Exists(cFileXml) And File.Exists(cFileXsl) Then
                                swResult = New StringWriter()
                                Using xwResult As XmlWriter = XmlWriter.Create(swResult)
                                    Dim xslT As New XslCompiledTransform                    'esegue il template xsl
                                    xslT.Load(cFileXsl)
                                    ' With DTDs ignored and no resolver, the reader does not fetch
                                    ' external DTDs or resources referenced by the notification
                                    ' file.
                                    Dim xrSettings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing}
                                    Using xrInput As XmlReader = XmlReader.Create(cFileXml, xrSettings)
                                        xslT.Transform(xrInput, xwResult)
                                    End Using
                                End Using
                            End If
                            If Not swResult Is Nothing Then
                                ' The rendered HTML is joined after a line break, below the
                                ' template text.
                                Messaggio = Messaggio & "<br>" & swResult.ToString
                            End If
                            ' As in MailInoltroCliente, the record is written before sending, but
                            ' the 1 sits in a different argument position.
                            FatSdi.WriteTx(ReaderFat("FatturaId"), -1, -1, "", "", -1, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, -1, 1, -1, -1)
                            ' Recipient is MailToMcPA with the Cmc copy lists; the attachment
                            ' argument is empty.
                            Dim ExitCode As Short = MailSendExt(m_Azienda, FatSdi.ParamFat("SmtpUserCli"), "", ReaderFat("MailToMcPA"), FatSdi.ParamFat("MailToCcCmc"), FatSdi.ParamFat("MailToCcnCmc"), Oggetto, Messaggio, "", "", 0)
                            If ExitCode = 0 Then        'completato
                                FatSdi.WriteLog("T", ReaderFat("FatturaId"), eFatSdiCodErrore.Messaggio, "La notifica di mancata consegna è stata inviata al cliente: " & ReaderFat("MailToMcPA"))
                            Else                        'completato con errori
                                FatSdi.WriteLog("T", ReaderFat("FatturaId"), eFatSdiCodErrore.Mail, "Errore nell'invio della notifica di mancata consegna al cliente: " & ReaderFat("MailToMcPA") & " - Codice errore: " & ExitCode.ToString)
                                MailSend(m_Azienda, FatSdi.ParamFat("SmtpUserMsg"), "", FatSdi.ParamFat("MailToMsgTx"), "", "", "ERRORE NELL'INVIO DELLA NOTIFICA DI MANCATA CONSEGNA AL CLIENTE: " & ReaderFat("MailToMcPA") & " - Codice errore: " & ExitCode.ToString, "ERRORE NELL'INVIO DELLA NOTIFICA DI MANCATA CONSEGNA AL CLIENTE: " & ReaderFat("MailToMcPA") & " - Codice errore: " & ExitCode.ToString, "", "", 0)
                            End If
                        End While
                        ReaderFat.Close()
                    End Using
                End Using
            Catch ex As Exception
                WriteError("FatSdi-MailMancataConsegnaCliente (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
            End Try
        End If
    End Sub

#End Region
#Region "MailMessaggiRx"
    ''' <summary>
    ''' Sends one HTML table of received invoices to MailToMsgRx, built by GoMailReport from the
    ''' MailMessaggi key; this runs only when TpMailToMsgRx is "N".
    ''' </summary>
    Public Sub MailMessaggiRx()
        Dim cEsitoFatSdi As String = "", FatSdi As New GoFatSdi(m_Azienda, cEsitoFatSdi, False)
        If cEsitoFatSdi = "" Then
            Try
                If FatSdi.ParamFat("ConnettoreRx") <> "W" Then Exit Sub
                If String.IsNullOrEmpty(FatSdi.ParamFat("SmtpUserMsg")) Then Exit Sub
                If String.IsNullOrEmpty(FatSdi.ParamFat("MailToMsgRx")) Then Exit Sub
                ' "N" selects this summary report and "A" selects MailMessaggiAllegatoRx, so the
                ' two methods never both act on the same MailMessaggi invoices in one
                ' configuration.
                If FatSdi.ParamFat("TpMailToMsgRx") <> "N" Then Exit Sub
                If Not FatSdi.ExistsRx(eFatSdiKeyRx.MailMessaggi) Then Exit Sub
                Dim MailRep As New GoMailReport.GoMailReport
                ' Each row MailRep reports through this event triggers
                ' MailMessaggiRx_ReportHtmlRowQuery, which marks that invoice through WriteRx.
                AddHandler MailRep.ReportHtmlRowQuery, AddressOf MailMessaggiRx_ReportHtmlRowQuery
                Dim Oggetto As String = "Report delle fatture ricevute dal Sistema di Interscambio - " & m_Azienda.RagSoc
                MailRep.ConnectionString = m_Azienda.ConnectionString
                MailRep.DataBaseName = m_Azienda.NomeDb
                ' The column widths add up to the full table: 10 + 5 + 35 + 20 + 15 + 15 = 100%.
                MailRep.TableWidth = "1200px"                             '    definizioni delle colonne
                MailRep.TableColumnAdd(New GoMailReportColumn("YFat", "Numero fattura", "10%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MailRep.TableColumnAdd(New GoMailReportColumn("DFat", "Data fattura", "5%", GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0))
                MailRep.TableColumnAdd(New GoMailReportColumn("RagSoc", "Ragione sociale", "35%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MailRep.TableColumnAdd(New GoMailReportColumn("Citta", "Città", "20%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MailRep.TableColumnAdd(New GoMailReportColumn("PartitaIva", "ID fiscale", "15%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                MailRep.TableColumnAdd(New GoMailReportColumn("TotFattura", "Importo Fattura", "15%", GoMailReportColumn.eVarType.VarNumeric, "2", True, "", "", False, "", False, "", 0))
                ' Defines the reportrowerr style in the report; the row handler receives a
                ' CssClass argument by reference.
                MailRep.CssClassAdd(".reportrowerr {font-size: 12px; font-weight: normal; color: #ffffff; background-color: #ff0000;}")              'colori dell'intestazione sono già definiti con una classe
                MailRep.TableTitleBackColor = "#cd5c5c"
                MailRep.TableTitleForeColor = "#ffffff"
                MailRep.TableRowBackColor = "#f7f7f7"
                MailRep.TableRowForeColor = "#000000"
                MailRep.Title = Oggetto
                ' ToString("d") writes the key as its number, so the text is the procedure name
                ' followed by 0 and that number, the same Top and NumKey pair the other methods
                ' pass as parameters.
                MailRep.Query = "sp_FattureRx_Key 0, " & eFatSdiKeyRx.MailMessaggi.ToString("d")
                MailRep.ReportHtmlExecuteQuery()                                        'esegue la query
                ' With no rows, no mail is sent.
                If MailRep.QueryHtmlRowsCount <> 0 Then                                 'invia il report se ha alterato qualcosa
                    MailSend(m_Azienda, FatSdi.ParamFat("SmtpUserMsg"), "", FatSdi.ParamFat("MailToMsgRx"), "", "", Oggetto, MailRep.HtmlText, "", "", 0)
                End If
                ' Pairs with the AddHandler above; it is skipped if an exception is thrown first.
                RemoveHandler MailRep.ReportHtmlRowQuery, AddressOf MailMessaggiRx_ReportHtmlRowQuery
            Catch ex As Exception
                WriteError("FatSdi-MailMessaggiRx (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Row callback for the MailMessaggiRx report: writes the read invoice's FatturaId back through
    ''' WriteRx with a 1 in the last argument, the same call MailMessaggiAllegatoRx makes after a
    ''' successful send.
    ''' </summary>
    Private Sub MailMessaggiRx_ReportHtmlRowQuery(ByRef Reader As SqlDataReader, ByRef CssClass As String)
        ' A new GoFatSdi is built for every row, with True as the third argument unlike the public
        ' methods, and its outcome string is not checked.
        Dim cEsitoFatSdi As String = "", FatSdi As New GoFatSdi(m_Azienda, cEsitoFatSdi, True)
        Try
            ' Exceptions are logged and not rethrown, so a failure on one row does not propagate
            ' to MailRep.
            FatSdi.WriteRx(Reader("FatturaId"), -1, -1, "", -1, -1, 1)                   'vuol dire che la fatture non deve essere più considerata
        Catch ex As Exception
            WriteError("FatSdi-MailMessaggiRx_ReportHtmlRowQuery (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub
#End Region
#Region "MailMessaggiAllegatoRx"
    ''' <summary>
    ''' Sends one mail per received invoice for the MailMessaggi key to MailToMsgRx, with the body
    ''' rendered from the invoice XML through a configurable stylesheet; this runs only when
    ''' TpMailToMsgRx is "A".
    ''' </summary>
    Public Sub MailMessaggiAllegatoRx()
        Dim cEsitoFatSdi As String = "", FatSdi As New GoFatSdi(m_Azienda, cEsitoFatSdi, False)
        If cEsitoFatSdi = "" Then
            Try
                If FatSdi.ParamFat("ConnettoreRx") <> "W" Then Exit Sub
                If String.IsNullOrEmpty(FatSdi.ParamFat("SmtpUserMsg")) Then Exit Sub
                If String.IsNullOrEmpty(FatSdi.ParamFat("MailToMsgRx")) Then Exit Sub
                If FatSdi.ParamFat("TpMailToMsgRx") <> "A" Then Exit Sub
                If Not FatSdi.ExistsRx(eFatSdiKeyRx.MailMessaggi) Then Exit Sub
                Using connection As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                    connection.Open()
                    Using command As New SqlCommand("sp_FattureRx_Key", connection)
                        command.CommandType = CommandType.StoredProcedure
                        With command
                            .Parameters.Add("Top", SqlDbType.Bit)
                            .Parameters("Top").Direction = ParameterDirection.Input
                            .Parameters("Top").Value = False
                            .Parameters.Add("NumKey", SqlDbType.SmallInt)
                            .Parameters("NumKey").Direction = ParameterDirection.Input
                            .Parameters("NumKey").Value = eFatSdiKeyRx.MailMessaggi
                        End With
                        Dim ReaderFat As SqlDataReader = command.ExecuteReader

                        ' The stylesheet path is computed once per run: TpFileXsl "X" gives
                        ' XSL\FTX.xsl under m_DirProgrammi.
                        Dim cFileXsl As String = Path.Combine(m_DirProgrammi, "XSL", "FT" & FatSdi.ParamFat("TpFileXsl") & ".xsl")
                        While ReaderFat.Read
                            ' The subject always has the number and date; the supplier part is
                            ' appended below.
                            Dim Oggetto As String = "FATTURA RICEVUTA " & ReaderFat("YFat").ToString.Trim & " del " & GoDataToText(ReaderFat("DFat"))
                            Dim Messaggio As String = ""
                            ' Without a company name, the subject shows the fiscal ID as Iso plus
                            ' PartitaIva, for example "IT" and "123" give "IT123"; otherwise it
                            ' shows the supplier name and city.
                            If String.IsNullOrEmpty(ReaderFat("RagSoc")) Then
                                Oggetto &= " - ID FISCALE: " & ReaderFat("Iso") & ReaderFat("PartitaIva")
                            Else
                                Oggetto &= " - FORNITORE " & ReaderFat("RagSoc") & " - " & ReaderFat("Citta")
                            End If
                            ' GetPathTxRx with False points to the incoming folder, whereas the
                            ' customer methods pass True.
                            Dim cFileXml As String = Path.Combine(FatSdi.GetPathTxRx(False, ReaderFat("DFat")), ReaderFat("NomeFileXml"))
                            ' If the XML or the stylesheet is missing, the mail is still sent,
                            ' with an empty body.
                            If File.Exists(cFileXml) And File.Exists(cFileXsl) Then
                                Dim swResult As StringWriter = New StringWriter()
                                Using xwResult As XmlWriter = XmlWriter.Create(swResult)
                                    Dim xslT As New XslCompiledTransform                    'esegue il template xsl
                                    xslT.Load(cFileXsl)
                                    Dim xrSettings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing}
                                    Using xrInput As XmlReader = XmlReader.Create(cFileXml, xrSettings)
                                        xslT.Transform(xrInput, xwResult)
                                    End Using
                                End Using
                                If Not swResult Is Nothing Then
                                    Messaggio &= swResult.ToString
                                End If
                            End If

                            ' The invoice is marked only after a successful send. Otherwise the
                            ' error is logged and the invoice stays pending for the next run.
                            Dim ExitCode As Short = MailSendExt(m_Azienda, FatSdi.ParamFat("SmtpUserMsg"), "", FatSdi.ParamFat("MailToMsgRx"), "", "", Oggetto, Messaggio, "", "", 0)
                            If ExitCode = 0 Then        'completato
                                FatSdi.WriteRx(ReaderFat("FatturaId"), -1, -1, "", -1, -1, 1)
                            Else                        'completato con errori
                                ' Unlike the outgoing methods, a failed send only goes to
                                ' WriteError; no invoice log entry or alert mail is produced.
                                WriteError("FatSdi-MailMessaggiAllegatoRx (" & m_Azienda.NomeDb & ") - Errore nell'invio della fattura ricevuta " & ReaderFat("FatturaId").ToString & " - Codice errore: " & ExitCode.ToString)
                            End If
                        End While
                        ReaderFat.Close()
                    End Using
                End Using
            Catch ex As Exception
                ' An exception ends the run; invoices already sent and marked stay marked, and the
                ' rest wait for a later run.
                WriteError("FatSdi-MailMessaggiAllegatoRx (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
            End Try
        End If
    End Sub
#End Region

End Class
