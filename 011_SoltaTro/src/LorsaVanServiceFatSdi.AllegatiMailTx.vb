' Copies the attachments embedded in FatturaPA XML invoices to disk, registers each one in the
' company database, and mails reports of transmission notifications. AllegatiFatturaTxRx finds the
' database row for an invoice, matches it to the XML bodies by number and date, and decodes each
' Allegati block. Path checks go through PercorsoInCartella and database inserts through
' InserimentoAllegatoFattura. For mail, TpMailToMsgTx picks the mode: "N" sends one HTML table of
' pending notifications, and "A" sends one mail per notification, built by running the
' notification XML through an XSL stylesheet. Every method creates its own GoFatSdi and connection
' and logs its errors through WriteError without rethrowing.
Imports System.IO.Compression
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl

Partial Public Class GoPlusServiceFatSdi

    ' m_DirProgrammi is declared once, in GoPlusServiceFatSdi.vb (the two halves of the class are joined).
    'Private m_DirProgrammi As String

#Region "Ricezione dei file fatture XML"

    ''' <summary>
    ''' Writes out the attachments of one sent (FatturaTx True) or received invoice. Only XML bodies
    ''' whose Numero and Data match the database row are processed. Each attachment is decoded from
    ''' Base64, unpacked if it is a ZIP, stored under the folder for the invoice date, and inserted
    ''' as a row for the invoice.
    ''' </summary>
    Private Sub AllegatiFatturaTxRx(FatturaTx As Boolean, FatturaId As Integer, XmlDoc As XmlDocument)
        Dim Err_Mess As String = ""
        ' If construction leaves Err_Mess non-empty, the method returns before reading anything.
        Dim FatSdi As GoFatSdi = New GoFatSdi(m_Azienda, Err_Mess, False)

        If Err_Mess <> "" Then
            Return
        End If

        Try
            If XmlDoc.SelectNodes("//Allegati") Is Nothing Then
                Return
            End If

            ' Holds the invoice row read from the database. The keys used below are YFat, DFat,
            ' NomeFile, NomeFileXml and FatturaId.
            Dim t As Dictionary(Of String, Object) = Nothing

            If FatturaTx Then
                t = FatSdi.ReadTx(FatturaId, 0, "")
                ' Nothing means no row was found for FatturaId, so there is nothing to match
                ' against.
                If t Is Nothing Then
                    Return
                End If
            Else
                t = FatSdi.ReadRx(FatturaId, 0)
                If t Is Nothing Then
                    Return
                End If
            End If

            For Each Fattura As XmlNode In XmlDoc.SelectNodes("//FatturaElettronicaBody")
                ' The comparison ignores case and trims the XML text, and DFat is converted by
                ' GoDataToIso8601 before it is compared with Data. If a body has no Numero or Data
                ' node, the exception ends the whole loop through the Catch below.
                If String.Compare(Fattura.SelectSingleNode("DatiGenerali/DatiGeneraliDocumento/Numero").InnerText.Trim(), t("YFat").ToString(), True) = 0 AndAlso
                    String.Compare(Fattura.SelectSingleNode("DatiGenerali/DatiGeneraliDocumento/Data").InnerText.Trim(), GoDataToIso8601(t("DFat")), True) = 0 Then
                    ' The ".//" path also finds Allegati nested at any depth inside this body, not
                    ' only direct children.
                    For Each AllegatoFattura As XmlNode In Fattura.SelectNodes(".//Allegati")
                        Dim NomeAttachment As String = ""
                        Dim DescrizioneAttachment As String = ""
                        Dim AlgoritmoCompressione As String = ""
                        Dim FormatoAttachment As String = ""
                        Dim BytesArray() As Byte = Nothing

                        If AllegatoFattura.SelectSingleNode("NomeAttachment") IsNot Nothing Then
                            NomeAttachment = AllegatoFattura.SelectSingleNode("NomeAttachment").InnerText.Trim()
                        End If
                        If AllegatoFattura.SelectSingleNode("AlgoritmoCompressione") IsNot Nothing Then
                            AlgoritmoCompressione = AllegatoFattura.SelectSingleNode("AlgoritmoCompressione").InnerText.Trim()
                        End If
                        If AllegatoFattura.SelectSingleNode("FormatoAttachment") IsNot Nothing Then
                            FormatoAttachment = AllegatoFattura.SelectSingleNode("FormatoAttachment").InnerText.Trim()
                        End If
                        If AllegatoFattura.SelectSingleNode("DescrizioneAttachment") IsNot Nothing Then
                            DescrizioneAttachment = AllegatoFattura.SelectSingleNode("DescrizioneAttachment").InnerText.Trim()
                        End If
                        If AllegatoFattura.SelectSingleNode("Attachment") IsNot Nothing Then
                            ' Malformed Base64 throws a FormatException, which abandons this
                            ' attachment and all the ones after it.
                            BytesArray = Convert.FromBase64String(AllegatoFattura.SelectSingleNode("Attachment").InnerText)
                        End If
                        ' An attachment without content or without a name is skipped without
                        ' notice.
                        If Not BytesArray Is Nothing AndAlso Not String.IsNullOrEmpty(NomeAttachment) Then
                            ' The destination folder depends on the direction and the invoice
                            ' date. The same folder is used for every file extracted from this
                            ' attachment.
                            Dim PathDestinazione As String = FatSdi.GetPathTxRx(FatturaTx, t("DFat"))
                            Dim NomeFile As String = ""

                            ' Either an AlgoritmoCompressione of ZIP or a .zip name sends the
                            ' attachment to the unpacking branch. Both tests ignore case.
                            If (String.Compare(AlgoritmoCompressione, "ZIP", True) = 0) Or (String.Compare(Path.GetExtension(NomeAttachment), ".ZIP", True) = 0) Then
                                'Allegato ZIP
                                Using MsZip As New MemoryStream(BytesArray)
                                    Using ZipArchive As New ZipArchive(MsZip)
                                        For Each ZipEntry As ZipArchiveEntry In ZipArchive.Entries
                                            ' ZipEntry.Name is only the file-name part of the
                                            ' entry. In both directions the prefix comes from
                                            ' NomeFileXml without its extension, for example
                                            ' "IT01_abc.xml" plus entry "doc.pdf" gives
                                            ' "IT01_abc_doc.pdf".
                                            NomeFile = Path.Combine(PathDestinazione, Path.GetFileNameWithoutExtension(t("NomeFileXml").ToString()) + "_" + ZipEntry.Name)
                                            ' GetExtension includes the dot, so "" or ".x" (length
                                            ' under 3) counts as missing. For example, name
                                            ' "IT01_abc_doc" with FormatoAttachment "PDF" becomes
                                            ' "IT01_abc_doc.PDF", and with ".pdf" no extra dot is
                                            ' added.
                                            If (Path.GetExtension(NomeFile).Length < 3) And Not String.IsNullOrEmpty(FormatoAttachment) Then
                                                NomeFile &= IIf(FormatoAttachment.IndexOf(".") = -1, ".", "") & FormatoAttachment
                                            End If
                                            ' An entry whose resolved path leaves the destination
                                            ' folder is skipped, and the loop moves on to the next
                                            ' entry.
                                            If Not PercorsoInCartella(PathDestinazione, NomeFile) Then
                                                Continue For
                                            End If
                                            ' ExtractToFile without the overwrite flag throws if
                                            ' the file exists, so an earlier copy is removed
                                            ' first.
                                            If File.Exists(NomeFile) Then
                                                File.Delete(NomeFile)
                                            End If
                                            ZipEntry.ExtractToFile(NomeFile)
                                            ' Registers the name that was actually written, prefix
                                            ' included.
                                            InserimentoAllegatoFattura(FatturaTx, t("FatturaId"), Path.GetFileName(NomeFile), DescrizioneAttachment, NomeFile)
                                        Next
                                    End Using
                                End Using
                            Else
                                ' A name that contains a backslash is reduced to its last segment,
                                ' for example "C:\docs\a b.pdf" becomes "a b.pdf".
                                If NomeAttachment.IndexOf("\") <> -1 AndAlso Path.GetFileName(NomeAttachment) <> "" Then
                                    NomeAttachment = Path.GetFileName(NomeAttachment)
                                End If
                                ' These replacements turn characters that Windows forbids in file
                                ' names, and spaces, into underscores, so "a b.pdf" becomes
                                ' "a_b.pdf".
                                NomeAttachment = NomeAttachment.Replace("\", "_")
                                NomeAttachment = NomeAttachment.Replace("/", "_")
                                NomeAttachment = NomeAttachment.Replace(":", "_")
                                NomeAttachment = NomeAttachment.Replace("*", "_")
                                NomeAttachment = NomeAttachment.Replace("?", "_")
                                NomeAttachment = NomeAttachment.Replace("<", "_")
                                NomeAttachment = NomeAttachment.Replace(">", "_")
                                NomeAttachment = NomeAttachment.Replace("|", "_")
                                NomeAttachment = NomeAttachment.Replace(" ", "_")
                                If FatturaTx Then
                                    ' A sent invoice takes its prefix from the NomeFile column,
                                    ' and a received one from NomeFileXml.
                                    NomeFile = Path.Combine(PathDestinazione, Path.GetFileNameWithoutExtension(t("NomeFile").ToString()) + "_" + NomeAttachment)
                                Else
                                    NomeFile = Path.Combine(PathDestinazione, Path.GetFileNameWithoutExtension(t("NomeFileXml").ToString()) + "_" + NomeAttachment)
                                End If
                                If (Path.GetExtension(NomeFile).Length < 3) And Not String.IsNullOrEmpty(FormatoAttachment) Then
                                    NomeFile &= IIf(FormatoAttachment.IndexOf(".") = -1, ".", "") & FormatoAttachment
                                End If
                                ' A name that resolves outside the folder is neither written nor
                                ' registered.
                                If PercorsoInCartella(PathDestinazione, NomeFile) Then
                                    If File.Exists(NomeFile) Then
                                        File.Delete(NomeFile)
                                    End If
                                    File.WriteAllBytes(NomeFile, BytesArray)
                                    ' Unlike the ZIP branch, this registers the cleaned attachment
                                    ' name without the invoice prefix. The full path still goes in
                                    ' as the last argument.
                                    InserimentoAllegatoFattura(FatturaTx, t("FatturaId"), NomeAttachment, DescrizioneAttachment, NomeFile)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            ' Attachments written before the exception stay on disk and in the database.
            WriteError("FatSdi-AllegatiFatturaTxRx (" + m_Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when NomeFile, once resolved to a full path, lies inside PathBase. This
    ''' blocks names with ".." or rooted paths.
    ''' </summary>
    Private Function PercorsoInCartella(PathBase As String, NomeFile As String) As Boolean
        ' An empty base resolves to the current working directory.
        Dim Base As String = Path.GetFullPath(If(String.IsNullOrEmpty(PathBase), ".", PathBase))
        ' The trailing separator makes sure "C:\Fat" does not accept "C:\Fatture\x.pdf": the check
        ' becomes against "C:\Fat\".
        If Not Base.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            Base &= Path.DirectorySeparatorChar
        End If
        ' The comparison ignores case, matching Windows file-system behaviour.
        Return Path.GetFullPath(NomeFile).StartsWith(Base, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Adds one attachment row through sp_FattureTxAll_Ins or sp_FattureRxAll_Ins. The file is
    ''' already on disk when this runs, and any error here is caught and logged.
    ''' </summary>
    Private Sub InserimentoAllegatoFattura(FatturaTx As Boolean, FatturaId As Integer, NomeAll As String, DesAll As String, NomeFileAll As String)
        Try
            Using CnAz As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                CnAz.Open()
                ' Picks the procedure by direction, for example sp_FattureTxAll_Ins for a sent
                ' invoice.
                Dim StoredName As String = "sp_Fatture" & IIf(FatturaTx, "Tx", "Rx") & "All_Ins"
                Using CmdProg As New SqlClient.SqlCommand(StoredName, CnAz)
                    CmdProg.CommandType = CommandType.StoredProcedure
                    CmdProg.CommandTimeout = m_Azienda.CommandTimeout

                    With CmdProg
                        .Parameters.Add("FatturaId", SqlDbType.Int)
                        .Parameters("FatturaId").Direction = ParameterDirection.Input
                        .Parameters("FatturaId").Value = FatturaId

                        ' With these sizes set, SqlClient cuts longer strings to 60, 100 and 150
                        ' characters when it sends them.
                        .Parameters.Add("NomeAll", SqlDbType.VarChar, 60)
                        .Parameters("NomeAll").Direction = ParameterDirection.Input
                        .Parameters("NomeAll").Value = NomeAll

                        .Parameters.Add("DesAll", SqlDbType.VarChar, 100)
                        .Parameters("DesAll").Direction = ParameterDirection.Input
                        .Parameters("DesAll").Value = DesAll

                        .Parameters.Add("NomeFile", SqlDbType.VarChar, 150)
                        .Parameters("NomeFile").Direction = ParameterDirection.Input
                        ' Only the name part of the full path is stored, for example
                        ' "IT01_abc_doc.pdf".
                        .Parameters("NomeFile").Value = Path.GetFileName(NomeFileAll)

                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        Catch ex As Exception
            WriteError("FatSdi-InserimentoAllegatoFattura (" + m_Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try
    End Sub

#End Region

#Region "Invio Messaggi"

    ''' <summary>
    ''' Sends a single summary mail of pending notifications for sent invoices. It runs only when
    ''' ConnettoreTx is "W", a sender and a recipient are set, and TpMailToMsgTx is "N".
    ''' MailMessaggiAllegatoTx requires "A", so only one of the two can run for a given
    ''' configuration.
    ''' </summary>
    Public Sub MailMessaggiTx()
        Dim Err_Mess As String = ""
        Dim FatSdi As GoFatSdi = New GoFatSdi(m_Azienda, Err_Mess, False)

        If Err_Mess <> "" Then
            Return
        End If

        Try
            If FatSdi.ParamFat("ConnettoreTx") <> "W" Then
                Return
            End If
            If String.IsNullOrEmpty(FatSdi.ParamFat("SmtpUserMsg")) Then
                Return
            End If
            If String.IsNullOrEmpty(FatSdi.ParamFat("MailToMsgTx")) Then
                Return
            End If
            If FatSdi.ParamFat("TpMailToMsgTx") <> "N" Then
                Return
            End If
            ' Controllo presenza di messaggi
            If Not FatSdi.ExistsTx(eFatSdiKeyTx.MailMessaggi) Then
                Return
            End If

            Dim MailReport As GoMailReport.GoMailReport = New GoMailReport.GoMailReport

            ' The handler runs once per row while the report is built. It colours rejection rows
            ' and calls WriteTxMsg for each listed message.
            AddHandler MailReport.ReportHtmlRowQuery, AddressOf Me.MailMessaggiTx_ReportHtmlRowQuery
            Dim Subject As String = "Report esiti trasmissione fatture al Sistema di Interscambio - " & m_Azienda.RagSoc

            MailReport.ConnectionString = m_Azienda.ConnectionString
            MailReport.DataBaseName = m_Azienda.NomeDb

            MailReport.TableWidth = "1200px"

            ' The first argument of each column names a field in the result set of the query
            ' below. The widths add up to 25+10+5+20+30+5+5 = 100%.
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesTpMsg", "Notifica", "25%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0S))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("YFat", "Numero fattura", "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0S))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DFat", "Data fattura", "5%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0S))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Cliente", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0S))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DesMsg", "Esito", "30%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0S))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DMsg", "Data", "5%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", False, "", False, "", 0S))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("TMsg", "Ora", "5%", GoMailReport.GoMailReportColumn.eVarType.VarTimeShort, "", False, "", "", False, "", False, "", 0S))

            ' This class is the one the row handler assigns to "NS" rows.
            MailReport.CssClassAdd(".reportrowerr {font-size: 12px; font-weight: normal; color: #ffffff; background-color: #ff0000;}")


            MailReport.TableTitleBackColor = "#2e8b57"
            MailReport.TableTitleForeColor = "#ffffff"
            MailReport.TableRowBackColor = "#f7f7f7"
            MailReport.TableRowForeColor = "#000000"

            MailReport.Title = Subject
            ' ToString("D") inserts the integer value of the enum member, so the query runs
            ' sp_FattureTx_Key with 0 and that key number.
            MailReport.Query = "sp_FattureTx_Key 0, " + eFatSdiKeyTx.MailMessaggi.ToString("D")
            ' The row handler runs during this call, so WriteTxMsg has already been called for
            ' every row before the mail below is sent.
            MailReport.ReportHtmlExecuteQuery()

            ' A nonzero row count converts to True, so the mail goes out only when at least one
            ' row was rendered.
            If MailReport.QueryHtmlRowsCount Then
                MailSend(m_Azienda, FatSdi.ParamFat("SmtpUserMsg"), "", FatSdi.ParamFat("MailToMsgTx"), "", "", Subject, MailReport.HtmlText, "", "", 0)
            End If

            RemoveHandler MailReport.ReportHtmlRowQuery, AddressOf Me.MailMessaggiTx_ReportHtmlRowQuery
        Catch ex As Exception
            WriteError("FatSdi-MailMessaggiTx (" + m_Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Receives the current report row. Setting CssClass changes the style of that row in the HTML.
    ''' </summary>
    Private Sub MailMessaggiTx_ReportHtmlRowQuery(ByRef Reader As SqlClient.SqlDataReader, ByRef CssClass As String)
        'Se TpMsg 'NS' notifica di scarto
        Dim Err_Mess As String = ""
        Dim FatSdi As GoFatSdi = New GoFatSdi(m_Azienda, Err_Mess, True)

        Try
            ' The comparison ignores case, so "ns" also gets the red style.
            If (String.Compare(Reader("TpMsg").ToString(), "NS", True) = 0) Then
                CssClass = "reportrowerr"
            End If
            ' Passes the row's FatturaId and TpMsg with the value 1. MailMessaggioAllegatoTx makes
            ' the same call for each mail it sends.
            FatSdi.WriteTxMsg(Reader("FatturaId"), Reader("TpMsg"), 1)
        Catch ex As Exception
            WriteError("FatSdi-MailMessaggiTx_ReportHtmlRowQuery (" + m_Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Per-message mode, used when TpMailToMsgTx is "A". It reads notification types from
    ''' sp_FattureTx_Key and hands each one to MailMessaggioAllegatoTx, which sends the mails for
    ''' that type.
    ''' </summary>
    Public Sub MailMessaggiAllegatoTx()
        Dim Err_Mess As String = ""

        Dim FatSdi As GoFatSdi = New GoFatSdi(m_Azienda, Err_Mess, False)

        If Err_Mess <> "" Then
            Return
        End If
        Try
            If FatSdi.ParamFat("ConnettoreTx") <> "W" Then
                Return
            End If
            If String.IsNullOrEmpty(FatSdi.ParamFat("SmtpUserMsg")) Then
                Return
            End If
            If String.IsNullOrEmpty(FatSdi.ParamFat("MailToMsgTx")) Then
                Return
            End If
            If FatSdi.ParamFat("TpMailToMsgTx") <> "A" Then
                Return
            End If
            ' Controllo presenza di messaggi
            If Not FatSdi.ExistsTx(eFatSdiKeyTx.MailMessaggiAllegato) Then
                Return
            End If
            Using CnAz As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                CnAz.Open()
                Using Cmd As New SqlClient.SqlCommand("sp_FattureTx_Key", CnAz)
                    Dim Reader As SqlClient.SqlDataReader = Nothing
                    Cmd.CommandType = CommandType.StoredProcedure
                    With Cmd
                        .Parameters.Add("Top", SqlDbType.Bit)
                        .Parameters("Top").Direction = ParameterDirection.Input
                        ' Top is sent as False, unlike the 0 literal passed to the same procedure
                        ' in MailMessaggiTx.
                        .Parameters("Top").Value = False

                        .Parameters.Add("NumKey", SqlDbType.SmallInt)
                        .Parameters("NumKey").Direction = ParameterDirection.Input
                        .Parameters("NumKey").Value = eFatSdiKeyTx.MailMessaggiAllegato
                    End With
                    Reader = Cmd.ExecuteReader()
                    While Reader.Read()
                        ' Each call opens its own connection, because this reader keeps CnAz busy
                        ' until it is closed.
                        MailMessaggioAllegatoTx(Reader("TpMsg"))
                    End While
                    Reader.Close()
                End Using
            End Using
        Catch ex As Exception
            WriteError("FatSdi-MailMessaggiAllegatoTx (" + m_Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sends one mail per notification of type TpMsg that sp_FattureTxMsg_KeyMsd returns. The body
    ''' is the notification file transformed by the XSL named after the type.
    ''' </summary>
    Private Sub MailMessaggioAllegatoTx(TpMsg As String)
        Dim Err_Mess As String = ""
        Dim FatSdi As GoFatSdi = New GoFatSdi(m_Azienda, Err_Mess, False)

        If Err_Mess <> "" Then
            Return
        End If

        Try
            Using CnAz As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                CnAz.Open()
                Using Cmd As New SqlClient.SqlCommand("sp_FattureTxMsg_KeyMsd", CnAz)
                    Dim Reader As SqlClient.SqlDataReader = Nothing

                    Cmd.CommandType = CommandType.StoredProcedure
                    With Cmd
                        .Parameters.Add("TpMsg", SqlDbType.Char, 2)
                        .Parameters("TpMsg").Direction = ParameterDirection.Input
                        .Parameters("TpMsg").Value = TpMsg
                    End With
                    Reader = Cmd.ExecuteReader
                    While Reader.Read()
                        Dim Subject As String = ""
                        Dim Body As String = ""
                        ' The notification file sits in the sent-invoice folder for the invoice
                        ' date, under the name from the NomeFile column.
                        Dim NomeFileNoti As String = Path.Combine(FatSdi.GetPathTxRx(True, Reader("DFat")), CStr(Reader("NomeFile")))
                        ' For example, TpMsg "NS" uses NS.xsl in the XSL subfolder of
                        ' m_DirProgrammi.
                        Dim NomeFileXsl As String = Path.Combine(m_DirProgrammi, "XSL", TpMsg + ".xsl")
                        Dim Writer As StringWriter = Nothing

                        ' If either file is missing, Writer stays Nothing and the mail goes out
                        ' without the transformed content.
                        If File.Exists(NomeFileNoti) And File.Exists(NomeFileXsl) Then
                            Writer = New StringWriter

                            ' Disposing the XmlWriter flushes its output into Writer, so
                            ' Writer.ToString below returns the complete HTML.
                            Using XmlWriter As XmlWriter = XmlWriter.Create(Writer)
                                Dim XslTrasform As XslCompiledTransform = New XslCompiledTransform
                                XslTrasform.Load(NomeFileXsl)
                                XslTrasform.Transform(NomeFileNoti, XmlWriter)
                            End Using
                        End If
                        If String.IsNullOrEmpty(Subject) Then
                            ' Maps the notification code to a subject prefix. Any other code
                            ' leaves the prefix empty, and then the subject is just the invoice
                            ' number.
                            Select Case TpMsg
                                Case "RC"
                                    Subject = "RICEVUTA CONSEGNA FATTURA: "
                                Case "NS"
                                    Subject = "NOTIFICA SCARTO FATTURA: "
                                Case "MC"
                                    Subject = "MANCATA CONSEGNA FATTURA: "
                                Case "AT"
                                    Subject = "ATTESTAZIONE DI AVVENUTA TRASMISSIONE CON IMPOSSIBILITA' DI RECAPITO DELLA FATTURA: "
                                Case "NE"
                                    Subject = "NOTIFICA DI ESITO DELLA FATTURA: "
                            End Select
                        Else
                            Subject += ","
                        End If
                        ' For example, "RC" with YFat " 12/A " gives "RICEVUTA CONSEGNA FATTURA:
                        ' 12/A".
                        Subject += Reader("YFat").ToString().Trim()
                        If String.IsNullOrEmpty(Body) Then
                            ' Rejections get a red heading placed before the transformed content.
                            If String.Compare(TpMsg, "NS", True) = 0 Then
                                Body = "<b><h1 style=""color:red;"">NOTIFICA DI SCARTO FATTURE</h1></b>"
                            End If
                        End If
                        If Writer IsNot Nothing Then
                            Body += Writer.ToString()
                        End If
                        ' Called before the mail is sent, so a failure in MailSendExt does not
                        ' undo it.
                        FatSdi.WriteTxMsg(Reader("FatturaId"), Reader("TpMsg"), 1)
                        If Not String.IsNullOrEmpty(Subject) Then
                            MailSendExt(m_Azienda, FatSdi.ParamFat("SmtpUserMsg"), "", FatSdi.ParamFat("MailToMsgTx"), "", "", Subject, Body, "", "", 0)
                        End If
                    End While
                    Reader.Close()
                End Using
            End Using
        Catch ex As Exception
            ' Catching here lets the loop in MailMessaggiAllegatoTx go on with the next type, but
            ' the rest of this type's rows are left unsent.
            WriteError("FatSdi-MailMessaggioAllegatoTx (" + m_Azienda.NomeDb + ") - Errore " + ex.Message)
        End Try
    End Sub

#End Region

End Class
