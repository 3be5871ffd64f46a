' Polls a web sync service for the outcome messages the SdI sent about this company's transmitted
' invoices, and stores each one locally. For each message it finds the matching invoice record,
' writes the message file into that invoice's folder, and reads dates, descriptions and outcome
' codes from its XML. It then inserts a row through a stored procedure and adds the message to a
' commit list. After the loop, the whole list is acknowledged back to the service in a single
' commit call. GoTo labels let messages without an invoice or without a payload skip parts of the
' per-message work but still reach the commit step.
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Resources
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports SoltaTro.FatSdi


Partial Public Class GoPlusServiceFatSdi

#Region "Ricezione messaggi esito dal SdI - Trasmittente"

    Public Sub GetMessaggiTxV10()
        Dim FatSdiError As String = ""
        ' The constructor reports setup problems through FatSdiError. A non-empty value ends the
        ' run here, before the Try block, so nothing is logged or written to the error output.
        Dim objFatSdi As New GoFatSdi(m_Azienda, FatSdiError, False)
        If Not String.IsNullOrEmpty(FatSdiError) Then Return
        Try
            ' Only the "W" connector value enables this polling. Any other value exits without
            ' contacting the service.
            If objFatSdi.ParamFat("ConnettoreTx") <> "W" Then
                Return
            End If
            'check parametri
            If String.IsNullOrEmpty(objFatSdi.ParamFat("CodTrasmittente")) Then
                Return
            End If
            'check parametri servizio di sync
            If String.IsNullOrEmpty(objFatSdi.ParamFat("UrlSync")) Then
                Return
            End If
            ' Skips the web call entirely when ExistsTx reports nothing for the DaRicevereMessaggi
            ' key.
            If Not objFatSdi.ExistsTx(eFatSdiKeyTx.DaRicevereMessaggi) Then
                Return
            End If
            If objFatSdi.ParamFat("TpLog") = "D" Then
                objFatSdi.WriteLog("T", 0, eFatSdiCodErrore.Messaggio, "Controllo presenza messaggi fatture trasmesse")
            End If
            ' The transmitter code is the country prefix concatenated with the code, so "IT" and
            ' "01234567890" give "IT01234567890". The same value is used again for the commit
            ' call.
            Dim CodTrasmittente As String = objFatSdi.ParamFat("PaeseTrasmittente") & objFatSdi.ParamFat("CodTrasmittente")
            Dim FatSdiWS As New FatSdiWeb
            ImpostaWs(FatSdiWS, objFatSdi.ParamFat("UrlSync"))
            Dim MessaggiTx As New MessaggioTxOutV10_Type
            ' Exceptions from the web call are stored in MsgErrore. Transport failures and
            ' service-reported errors then take the same logging branch below.
            Try
                MessaggiTx = FatSdiWS.GetMessaggiTxV10(CodTrasmittente, m_Azienda.PartitaIva)
            Catch ex As Exception
                MessaggiTx.MsgErrore = ex.Message
            End Try
            If Not String.IsNullOrEmpty(MessaggiTx.MsgErrore) Then
                objFatSdi.WriteLog("T", 0, eFatSdiCodErrore.Trasmissione, "Errore nella ricezione dei messaggi delle fatture trasmesse - Errore: " & MessaggiTx.MsgErrore)
                Return
            Else
                ' A null or empty message list returns before any commit call is made.
                If MessaggiTx.MessaggiTx Is Nothing Then Return
                If MessaggiTx.MessaggiTx.Length = 0 Then Return
                If objFatSdi.ParamFat("TpLog") = "D" Then
                    objFatSdi.WriteLog("T", 0, eFatSdiCodErrore.Messaggio, "Elaborazione messaggi fatture trasmesse - Elementi: " & MessaggiTx.MessaggiTx.Length.ToString)
                End If
            End If
            ' TabValori is overwritten for every message. CommitMessaggi grows by one slot for
            ' each message that reaches the Commit label. IndCommit starts at -1, so the first
            ' ReDim Preserve creates a one-element array.
            Dim TabValori As Dictionary(Of String, Object) = Nothing
            Dim CommitMessaggi() As CommitMessaggioTxV10_Type = Nothing
            Dim IndCommit As Short = -1
            ' The loop index and IndCommit are Short, so indices are bounded by 32767.
            For Ind As Short = 0 To MessaggiTx.MessaggiTx.Length - 1
                Dim NomeFileRx As String = ""
                Dim PathFileRx As String = ""
                Dim FileName As String = ""
                Dim FileNameSrv As String = ""
                Dim PathFileTx As String = ""
                Dim EsitoSdI As String = ""
                Dim DesMsg As String = ""
                Dim DRicezione As Integer = 0
                Dim TRicezione As Integer = 0
                Dim DConsegna As Integer = 0
                Dim TConsegna As Integer = 0
                Dim DPresaInCarico As Integer = 0
                Dim XmlDoc As XmlDocument = Nothing
                ' Looks up the transmitted invoice by its id. An empty dictionary means no record:
                ' the message is logged, then jumps straight to Commit, so it is still
                ' acknowledged without writing a file or a database row.
                TabValori = objFatSdi.ReadTx(0, MessaggiTx.MessaggiTx(Ind).FatturaId, "")
                If TabValori.Count = 0 Then
                    objFatSdi.WriteLog("T", 0, eFatSdiCodErrore.Messaggio, "Il messaggio della fattura trasmessa non è stato trovato - ID: " & MessaggiTx.MessaggiTx(Ind).FatturaId.ToString)
                    GoTo Commit
                Else
                    ' For zipped transmissions the record is looked up again by file name. The
                    ' message name is cut at the index IndexOfChar returns for the second
                    ' underscore, but only when the name has at least two underscores.
                    If TabValori("Zippato") Then
                        NomeFileRx = MessaggiTx.MessaggiTx(Ind).NomeFile
                        If (NomeFileRx.Split("_").Length - 1) >= 2 Then
                            NomeFileRx = NomeFileRx.Substring(0, objFatSdi.IndexOfChar(NomeFileRx, "_"c, 2))
                        End If
                        TabValori = objFatSdi.ReadTx(0, 0, NomeFileRx)
                        ' Unlike the not-found case above, a failed lookup by name skips the
                        ' message without adding it to the commit list.
                        If TabValori.Count = 0 Then Continue For
                    End If
                End If
                ' The destination folder is derived from the invoice's DFat value. Path.Combine
                ' with a single argument returns that path unchanged.
                PathFileRx = Path.Combine(objFatSdi.GetPathTxRx(True, TabValori("DFat")))
                FileName = MessaggiTx.MessaggiTx(Ind).NomeFile
                FileNameSrv = MessaggiTx.MessaggiTx(Ind).NomeFile
                ' With exactly three underscores, the local name keeps everything after the second
                ' underscore but swaps the server prefix for the invoice's NomeFlusso. If
                ' IndexOfChar returns the second underscore's position,
                ' "IT01234567890_00001_RC_001.xml" with NomeFlusso "IT01234567890_0000A" becomes
                ' "IT01234567890_0000A_RC_001.xml". FileNameSrv keeps the server name for the
                ' database row.
                If (FileNameSrv.Split("_").Length - 1) = 3 Then
                    FileName = TabValori("NomeFlusso").ToString.Trim & "_" & FileNameSrv.Substring(objFatSdi.IndexOfChar(FileNameSrv, "_"c, 2) + 1)
                End If
                ' Strips any directory part, so the file can only land inside PathFileRx.
                FileName = Path.GetFileName(FileName)
                PathFileTx = Path.Combine(PathFileRx, FileName)
                ' A previous copy of the same message is removed, so a re-delivered message
                ' replaces the old file.
                If File.Exists(PathFileTx) Then
                    File.Delete(PathFileTx)
                End If
                ' With no payload, writing and parsing are skipped and XmlDoc stays Nothing. The
                ' database row is still inserted, with zero dates and an empty description.
                If MessaggiTx.MessaggiTx(Ind).StreamFile Is Nothing OrElse MessaggiTx.MessaggiTx(Ind).StreamFile.Length = 0 Then
                    GoTo BackupTx
                End If
                File.WriteAllBytes(PathFileTx, MessaggiTx.MessaggiTx(Ind).StreamFile)
                ' Backs up the raw message file, a zip archive included, before any parsing.
                BackupExportFatturaTxMsg(objFatSdi, TabValori("FatturaId"), FileName)
                Select Case MessaggiTx.MessaggiTx(Ind).TpMsg
                    ' An AT message that is not a .zip falls out of this Case without loading XML,
                    ' so no details are extracted for it.
                    Case "AT"
                        If String.Compare(Path.GetExtension(FileName), ".ZIP", True) = 0 Then
                            Using ms As New MemoryStream(MessaggiTx.MessaggiTx(Ind).StreamFile)
                                Using zip As New System.IO.Compression.ZipArchive(ms, System.IO.Compression.ZipArchiveMode.Read)
                                    For Each entry As System.IO.Compression.ZipArchiveEntry In zip.Entries
                                        ' Only XML entries whose name contains "_AT_" are
                                        ' extracted and parsed. If several match, XmlDoc ends up
                                        ' holding the last one.
                                        If String.Compare(Path.GetExtension(entry.Name), ".XML", True) = 0 And entry.Name.Contains("_AT_") Then
                                            FileName = Path.GetFileName(entry.Name)
                                            PathFileTx = Path.Combine(PathFileRx, FileName)
                                            ' ExtractToFile without the overwrite flag throws when
                                            ' the target exists, so the old copy must be deleted
                                            ' first.
                                            If File.Exists(PathFileTx) Then
                                                File.Delete(PathFileTx)
                                            End If
                                            entry.ExtractToFile(PathFileTx)
                                            BackupExportFatturaTxMsg(objFatSdi, TabValori("FatturaId"), FileName)
                                            XmlDoc = New XmlDocument()
                                            ' entry.Open returns a fresh stream over the entry's
                                            ' decompressed content, independent of the file just
                                            ' extracted.
                                            XmlDoc.Load(entry.Open)
                                        End If
                                    Next
                                End Using
                            End Using
                            Exit Select
                        End If
                    ' These types are parsed from the file written above. Any TpMsg value not
                    ' listed leaves XmlDoc Nothing.
                    Case "RC", "NS", "MC", "NE", "DT"
                        XmlDoc = New XmlDocument()
                        Using FStream As New FileStream(PathFileTx, FileMode.Open, FileAccess.Read)
                            XmlDoc.Load(FStream)
                        End Using
                End Select
' Also reached by the GoTo for empty payloads, in which case XmlDoc is Nothing and the extraction
' below is skipped.
BackupTx:
                If Not XmlDoc Is Nothing Then
                    Select Case MessaggiTx.MessaggiTx(Ind).TpMsg
                        Case "RC"
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")) Then
                                ' The timestamp is split into two integers formatted yyyyMMdd and
                                ' HHmmss. A time of 10:30:45 gives TRicezione 103045.
                                ' Convert.ToDateTime parses the text with the current culture.
                                DRicezione = Convert.ToInt32(Convert.ToDateTime(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")).ToString("yyyyMMdd"))
                                TRicezione = Convert.ToInt32(Convert.ToDateTime(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")).ToString("HHmmss"))
                            End If
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//DataOraConsegna")) Then
                                DConsegna = Convert.ToInt32(Convert.ToDateTime(GetSingleNodeValue(XmlDoc, "//DataOraConsegna")).ToString("yyyyMMdd"))
                                TConsegna = Convert.ToInt32(Convert.ToDateTime(GetSingleNodeValue(XmlDoc, "//DataOraConsegna")).ToString("HHmmss"))
                            End If
                            ' The description becomes "Codice destinatario: X". When a Descrizione
                            ' exists, " - Y" is appended.
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//Destinatario/Codice")) Then
                                DesMsg = "Codice destinatario: " & GetSingleNodeValue(XmlDoc, "//Destinatario/Codice")
                            End If
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//Destinatario/Descrizione")) Then
                                DesMsg &= " - " & GetSingleNodeValue(XmlDoc, "//Destinatario/Descrizione")
                            End If
                        Case "NS"
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")) Then
                                DRicezione = Convert.ToInt32(Convert.ToDateTime(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")).ToString("yyyyMMdd"))
                                TRicezione = Convert.ToInt32(Convert.ToDateTime(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")).ToString("HHmmss"))
                            End If
                            If XmlDoc.SelectNodes("//ListaErrori") Is Nothing Then Exit Select
                            ' Each error is rendered as "Codice: X - Y", and errors are joined
                            ' with CRLF. The IIf avoids a leading line break before the first
                            ' error.
                            For Each XmlNodeItem As XmlNode In XmlDoc.SelectNodes("//ListaErrori/Errore")
                                DesMsg &= IIf(String.IsNullOrEmpty(DesMsg), "", vbCrLf) & "Codice: " & GetSingleNodeValue(XmlNodeItem, "Codice") & " - " & GetSingleNodeValue(XmlNodeItem, "Descrizione")
                            Next
                        Case "MC"
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")) Then
                                DRicezione = Convert.ToInt32(Convert.ToDateTime(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")).ToString("yyyyMMdd"))
                                TRicezione = Convert.ToInt32(Convert.ToDateTime(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")).ToString("HHmmss"))
                            End If
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//DataMessaADisposizione")) Then
                                ' Only the date part of DataMessaADisposizione is kept. It is sent
                                ' as the DDisposizione parameter.
                                DPresaInCarico = Convert.ToInt32(Convert.ToDateTime(GetSingleNodeValue(XmlDoc, "//DataMessaADisposizione")).ToString("yyyyMMdd"))
                            End If
                            ' "//Descrizione" selects the first Descrizione element anywhere in
                            ' the document.
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//Descrizione")) Then
                                DesMsg = GetSingleNodeValue(XmlDoc, "//Descrizione")
                            End If
                        Case "NE"
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//EsitoCommittente/Esito")) Then
                                EsitoSdI = GetSingleNodeValue(XmlDoc, "//EsitoCommittente/Esito")
                                ' EC01 and EC02 map to accepted and rejected texts. Any other code
                                ' leaves DesMsg empty, but the raw code is still saved as Esito.
                                Select Case EsitoSdI
                                    Case "EC01"
                                        DesMsg = "Fattura accettata"
                                    Case "EC02"
                                        DesMsg = "Fattura rifiutata"
                                End Select
                            End If
                        Case "AT"
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")) Then
                                DRicezione = Convert.ToInt32(Convert.ToDateTime(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")).ToString("yyyyMMdd"))
                                TRicezione = Convert.ToInt32(Convert.ToDateTime(GetSingleNodeValue(XmlDoc, "//DataOraRicezione")).ToString("HHmmss"))
                            End If
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//Destinatario/Codice")) Then
                                DesMsg = "Codice destinatario: " & GetSingleNodeValue(XmlDoc, "//Destinatario/Codice")
                            End If
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//Destinatario/Descrizione")) Then
                                DesMsg &= " - " & GetSingleNodeValue(XmlDoc, "//Destinatario/Descrizione")
                            End If
                        Case "DT"
                            ' The invoice reference always comes first, so the description, if
                            ' present, goes on a new line after it.
                            DesMsg = "Riferimento fattura " & GetSingleNodeValue(XmlDoc, "//RiferimentoFattura")
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(XmlDoc, "//Descrizione")) Then
                                DesMsg &= IIf(String.IsNullOrEmpty(DesMsg), "", vbCrLf) & GetSingleNodeValue(XmlDoc, "//Descrizione")
                            End If
                    End Select
                    ' Runs only when a document was parsed. The flag passed is true only for NS
                    ' messages, compared case-insensitively.
                    BackupExportFatturaTx(objFatSdi, TabValori("FatturaId"), (String.Compare(MessaggiTx.MessaggiTx(Ind).TpMsg, "NS", True) = 0))
                End If
                ' A new connection is opened for each message. Fields not extracted for the
                ' message type are sent as 0 or empty strings.
                Using cn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                    cn.Open()
                    Using cmd As New SqlCommand("sp_FattureTxMsg_Ins", cn)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = m_Azienda.CommandTimeout
                        With cmd
                            .Parameters.Add("FatturaId", SqlDbType.Int)
                            .Parameters("FatturaId").Direction = ParameterDirection.Input
                            .Parameters("FatturaId").Value = TabValori("FatturaId")
                            .Parameters.Add("TpMsg", SqlDbType.Char, 2)
                            .Parameters("TpMsg").Direction = ParameterDirection.Input
                            .Parameters("TpMsg").Value = MessaggiTx.MessaggiTx(Ind).TpMsg
                            .Parameters.Add("IdentificativoSdI", SqlDbType.VarChar, 12)
                            .Parameters("IdentificativoSdI").Direction = ParameterDirection.Input
                            .Parameters("IdentificativoSdI").Value = MessaggiTx.MessaggiTx(Ind).IdentificativoSdI
                            .Parameters.Add("NomeFile", SqlDbType.VarChar, 50)
                            .Parameters("NomeFile").Direction = ParameterDirection.Input
                            .Parameters("NomeFile").Value = FileName
                            .Parameters.Add("NomeFileSrv", SqlDbType.VarChar, 50)
                            .Parameters("NomeFileSrv").Direction = ParameterDirection.Input
                            .Parameters("NomeFileSrv").Value = FileNameSrv
                            .Parameters.Add("DMsg", SqlDbType.Int)
                            .Parameters("DMsg").Direction = ParameterDirection.Input
                            .Parameters("DMsg").Value = MessaggiTx.MessaggiTx(Ind).DMsg
                            .Parameters.Add("TMsg", SqlDbType.Int)
                            .Parameters("TMsg").Direction = ParameterDirection.Input
                            .Parameters("TMsg").Value = MessaggiTx.MessaggiTx(Ind).TMsg
                            .Parameters.Add("DesMsg", SqlDbType.VarChar, 3000)
                            .Parameters("DesMsg").Direction = ParameterDirection.Input
                            .Parameters("DesMsg").Value = DesMsg
                            .Parameters.Add("DRicezione", SqlDbType.Int)
                            .Parameters("DRicezione").Direction = ParameterDirection.Input
                            .Parameters("DRicezione").Value = DRicezione
                            .Parameters.Add("TRicezione", SqlDbType.Int)
                            .Parameters("TRicezione").Direction = ParameterDirection.Input
                            .Parameters("TRicezione").Value = TRicezione
                            .Parameters.Add("DConsegna", SqlDbType.Int)
                            .Parameters("DConsegna").Direction = ParameterDirection.Input
                            .Parameters("DConsegna").Value = DConsegna
                            .Parameters.Add("TConsegna", SqlDbType.Int)
                            .Parameters("TConsegna").Direction = ParameterDirection.Input
                            .Parameters("TConsegna").Value = TConsegna
                            .Parameters.Add("DDisposizione", SqlDbType.Int)
                            .Parameters("DDisposizione").Direction = ParameterDirection.Input
                            .Parameters("DDisposizione").Value = DPresaInCarico
                            .Parameters.Add("Esito", SqlDbType.VarChar, 4)
                            .Parameters("Esito").Direction = ParameterDirection.Input
                            .Parameters("Esito").Value = EsitoSdI
                            .ExecuteNonQuery()
                        End With
                    End Using
                End Using
                ' Logged against the invoice id, unlike the run-level messages, which use 0.
                objFatSdi.WriteLog("T", TabValori("FatturaId"), eFatSdiCodErrore.Messaggio, "Messaggio della fattura ricevuto dal SdI")
' Messages inserted successfully, and messages with no invoice record, both arrive here. Each adds
' its FatturaId and TpMsg pair to the commit list.
Commit:
                Dim objCommit As New CommitMessaggioTxV10_Type
                objCommit.FatturaId = MessaggiTx.MessaggiTx(Ind).FatturaId
                objCommit.TpMsg = MessaggiTx.MessaggiTx(Ind).TpMsg
                IndCommit += 1
                ReDim Preserve CommitMessaggi(IndCommit)
                CommitMessaggi(IndCommit) = objCommit
            Next
            ' No acknowledgements were collected, for example when every message was skipped by
            ' the name lookup, so the commit call is not made.
            If IndCommit = -1 Then Return
            Dim Commit As New CommitMessaggioTxOutV10_Type
            Try
                ' All collected messages are acknowledged in one call. A failure is only logged;
                ' files and database rows already written are left in place.
                Commit = FatSdiWS.CommitMessaggiTxV10(CodTrasmittente, m_Azienda.PartitaIva, CommitMessaggi)
            Catch ex As Exception
                Commit.MsgErrore = ex.Message
            End Try
            If Not String.IsNullOrEmpty(Commit.MsgErrore) Then
                objFatSdi.WriteLog("T", 0, eFatSdiCodErrore.Commit, "Errore nel commit dei messaggi delle fatture trasmesse - Errore: " & Commit.MsgErrore)
            Else
                objFatSdi.WriteLog("T", 0, eFatSdiCodErrore.Messaggio, "Commit dei messaggi delle fatture trasmesse eseguito correttamente")
            End If
        Catch ex As Exception
            ' An exception in any message's file, XML or database work ends the loop here. The
            ' commit call is then skipped for all messages, including those already inserted.
            WriteError("FatSdi-GetMessaggiTxV10 (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)
        End Try
    End Sub

#End Region

End Class
