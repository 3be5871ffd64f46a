' Downloads invoices received through the FatSdi web service and reports the replies back to it,
' keeping local copies on disk and records in the company database. GetFattureRxV10 fetches the
' pending invoices, writes their files under the receive path, reads the supplier and each invoice
' body from the XML, and stores one row per body through sp_FattureRx_Ins before confirming every
' downloaded item to the server in one commit call. PutRisposteRxV10 reads the local invoices
' whose outcome has been inserted, sends their replies in one call and updates their state. Both
' routines run only when the receive connector is "W" and the transmitter code and sync URL are
' set. CombinaPercorsoRx keeps server-supplied file names inside the receive directory.
Imports System.Data.SqlClient
Imports System.IO

Imports System.Xml
Imports System.Xml.XPath

Imports dss_document
Imports dss_document.Signature
Imports dss_spi

Imports System.Net.Mail

Partial Public Class GoPlusServiceFatSdi

    ''' <summary>
    ''' Fetches pending received invoices for AziendaPartitaIva, saves each item's files, inserts
    ''' one local row per invoice body and then sends a commit for all items of the batch. Any
    ''' exception escaping the inner steps is caught by the outer handler and only written with
    ''' WriteError, so the remaining items are skipped and no commit is sent for the batch.
    ''' </summary>
    Public Sub GetFattureRxV10(ByVal AziendaPartitaIva As String)

        Dim ErrMsg As String = ""
        Dim RxObj As New GoPlusServiceFatSdi.GoFatSdi(m_Azienda, ErrMsg, False)



        ' The whole routine is skipped, without logging, unless ErrMsg is still empty after RxObj
        ' has been built.
        If String.IsNullOrEmpty(ErrMsg) Then

            Try

                ' Each of these settings must be present; otherwise the routine exits quietly
                ' before contacting the server.
                If RxObj.ParamFat("ConnettoreRx") <> "W" Then Exit Sub
                If String.IsNullOrEmpty(RxObj.ParamFat("CodTrasmittente")) Then Exit Sub
                If String.IsNullOrEmpty(RxObj.ParamFat("UrlSync")) Then Exit Sub
                ' The "D" log type adds this extra trace message before each check.
                If RxObj.ParamFat("TpLog") = "D" Then
                    RxObj.WriteLog("R", 0, eFatSdiCodErrore.Messaggio, "Controllo presenza fatture da ricevere")
                End If

                ' The transmitter code sent to the service is the country prefix joined to the
                ' code, e.g. "IT" and "12345" give "IT12345".
                Dim CodTrasmittente As String = RxObj.ParamFat("PaeseTrasmittente") & RxObj.ParamFat("CodTrasmittente")

                Dim SdiWs As New FatSdi.FatSdiWeb()
                ImpostaWs(SdiWs, RxObj.ParamFat("UrlSync"))

                Dim GetFattureRx As New FatSdi.FatturaRxOutV10_Type()


                ' A thrown call is turned into MsgErrore on the pre-built result object, so the
                ' single check below handles both transport failures and errors reported by the
                ' server.
                Try

                    GetFattureRx = SdiWs.GetFattureRxV10(CodTrasmittente, AziendaPartitaIva)

                Catch ex As Exception

                    GetFattureRx.MsgErrore = ex.Message

                End Try

                If Not String.IsNullOrEmpty(GetFattureRx.MsgErrore) Then
                    RxObj.WriteLog("R", 0, eFatSdiCodErrore.Trasmissione, "Errore nella ricezione delle fatture ricevute - Errore: " & GetFattureRx.MsgErrore)
                    Exit Sub
                End If

                ' An empty or missing list means there is nothing to receive, and no commit is
                ' sent.
                If GetFattureRx.FattureRx Is Nothing Then Exit Sub
                If GetFattureRx.FattureRx.Length = 0 Then Exit Sub

                ' Commits grows by one entry per downloaded item through ReDim Preserve; i holds
                ' its last index and stays -1 while nothing has been added.
                Dim Commits() As FatSdi.CommitFatturaRxV10_Type = Nothing
                Dim i As Int16 = -1


                For ia As Int16 = 0 To GetFattureRx.FattureRx.Length - 1

                    ' These values are reset for every downloaded item, so supplier data never
                    ' carries over from the previous file.
                    Dim FileXml As XmlDocument = Nothing

                    Dim FilePath As String = ""

                    Dim RagioneSociale As String = ""
                    Dim RagioneSociale2 As String = ""
                    Dim Indirizzo As String = ""
                    Dim NumCiv As String = ""
                    Dim Cap As String = ""
                    Dim Citta As String = ""
                    Dim Provincia As String = ""
                    Dim Nazione As String = ""
                    Dim PaeseIva As String = ""
                    Dim PartitaIva As String = ""
                    Dim CodFiscale As String = ""

                    ' Starts True for each item so the backup export below runs for the first
                    ' invoice body of that file only.
                    Dim EsisteFatturaXml As Boolean = True

                    ' The target folder is chosen by RxObj from the invoice date of the downloaded
                    ' item.
                    Dim PathRx As String = RxObj.GetPathTxRx(False, GetFattureRx.FattureRx(ia).DFat)

                    ' The main file is saved as received, before any parsing.
                    If GetFattureRx.FattureRx(ia).StreamFile IsNot Nothing Then

                        ' The server-supplied name goes through CombinaPercorsoRx, which throws if
                        ' the name would resolve outside PathRx.
                        FilePath = CombinaPercorsoRx(PathRx, GetFattureRx.FattureRx(ia).NomeFile)

                        ' A file left over from an earlier download of the same item is removed
                        ' first, so the new bytes replace it.
                        If File.Exists(FilePath) Then
                            File.Delete(FilePath)
                        End If


                        File.WriteAllBytes(FilePath, GetFattureRx.FattureRx(ia).StreamFile)

                    End If

                    ' Only items with an XML stream are parsed and stored in the database; the
                    ' others are saved to disk and still committed.
                    If GetFattureRx.FattureRx(ia).StreamFileXml IsNot Nothing Then

                        FilePath = CombinaPercorsoRx(PathRx, GetFattureRx.FattureRx(ia).NomeFileXml)

                        If File.Exists(FilePath) Then
                            File.Delete(FilePath)
                        End If


                        File.WriteAllBytes(FilePath, GetFattureRx.FattureRx(ia).StreamFileXml)

                        ' The XML is parsed from the downloaded bytes in memory rather than reread
                        ' from the file just written.
                        FileXml = New XmlDocument()
                        Using memStream As New MemoryStream(GetFattureRx.FattureRx(ia).StreamFileXml)
                            FileXml.Load(memStream)
                        End Using

                        'DENOMINAZIONE (CONTROLLO PER NOME E COGNOME)
                        RagioneSociale = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/Anagrafica/Denominazione")

                        ' When the supplier has no company name, a person's name is built as "Nome
                        ' Cognome" if either part exists; with only one part the result keeps the
                        ' joining space.
                        If String.IsNullOrEmpty(RagioneSociale) Then
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/Anagrafica/Nome")) Or Not String.IsNullOrEmpty(GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/Anagrafica/Cognome")) Then
                                RagioneSociale = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/Anagrafica/Nome") & " " & GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/Anagrafica/Cognome")
                            End If
                        End If

                        'INDIRIZZO
                        Indirizzo = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/Sede/Indirizzo")
                        ' A civic number is appended after a comma, e.g. "Via Roma" and "10"
                        ' become "Via Roma, 10".
                        NumCiv = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/Sede/NumeroCivico")
                        If Not String.IsNullOrEmpty(NumCiv) Then
                            Indirizzo = Indirizzo & ", " & NumCiv
                        End If

                        Cap = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/Sede/CAP")
                        Citta = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/Sede/Comune")
                        Provincia = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/Sede/Provincia")
                        Nazione = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/Sede/Nazione")

                        'PARTITA IVA E CODICE FISCALE
                        PaeseIva = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/IdFiscaleIVA/IdPaese")
                        PartitaIva = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/IdFiscaleIVA/IdCodice")
                        CodFiscale = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/CodiceFiscale")

                        ' If neither VAT number nor tax code is found under DatiAnagrafici, all
                        ' four values, the name included, are reread from nodes placed directly
                        ' under CedentePrestatore; the name is replaced by that node's value in
                        ' this case.
                        If String.IsNullOrEmpty(PartitaIva) And String.IsNullOrEmpty(CodFiscale) Then
                            PaeseIva = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/IdFiscaleIVA/IdPaese")
                            PartitaIva = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/IdFiscaleIVA/IdCodice")
                            CodFiscale = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/CodiceFiscale")
                            RagioneSociale = GetSingleNodeValue(FileXml, "//FatturaElettronicaHeader/CedentePrestatore/Denominazione")
                        End If


                        ' The metadata file is written only inside the XML branch, so an item
                        ' without an XML stream never has its metadata saved.
                        If GetFattureRx.FattureRx(ia).StreamFileMetadati IsNot Nothing Then

                            FilePath = CombinaPercorsoRx(PathRx, GetFattureRx.FattureRx(ia).NomeFileMetadati)

                            If File.Exists(FilePath) Then
                                File.Delete(FilePath)
                            End If


                            File.WriteAllBytes(FilePath, GetFattureRx.FattureRx(ia).StreamFileMetadati)

                        End If

                        ' The name is split across two 50-character columns: 70 characters give 50
                        ' plus 20, while 120 characters give characters 0 to 49 and 50 to 99,
                        ' dropping the last 20.
                        If RagioneSociale.Length > 100 Then
                            RagioneSociale2 = RagioneSociale.Substring(50, 50)
                            RagioneSociale = RagioneSociale.Substring(0, 50)
                        Else
                            If RagioneSociale.Length > 50 Then
                                RagioneSociale2 = RagioneSociale.Substring(50, RagioneSociale.Length - 50)
                                RagioneSociale = RagioneSociale.Substring(0, 50)
                            End If
                        End If

                        ' Values are cut to the column sizes used below, e.g. the postal code to 5
                        ' characters and province and country to 2.
                        If Indirizzo.Length > 50 Then Indirizzo = Indirizzo.Substring(0, 50)
                        If Cap.Length > 5 Then Cap = Cap.Substring(0, 5)
                        If Citta.Length > 50 Then Citta = Citta.Substring(0, 50)
                        If Provincia.Length > 2 Then Provincia = Provincia.Substring(0, 2)
                        If Nazione.Length > 2 Then Nazione = Nazione.Substring(0, 2)

                        ' Each FatturaElettronicaBody becomes its own database row; several bodies
                        ' in one file share the supplier data, file names and server FatturaId.
                        For Each FatturaNode As XmlNode In FileXml.SelectNodes("//FatturaElettronicaBody")

                            Dim FatturaRxId = 0

                            Dim TpFat As String = ""
                            Dim YFat As String = ""
                            Dim DFat As Integer = 0

                            Dim TotFattura As Decimal = 0.0

                            ' These XPaths are relative to the current body node, not to the whole
                            ' document.
                            TpFat = GetSingleNodeValue(FatturaNode, "DatiGenerali/DatiGeneraliDocumento/TipoDocumento")
                            YFat = GetSingleNodeValue(FatturaNode, "DatiGenerali/DatiGeneraliDocumento/Numero")
                            ' An empty date leaves DFat at 0; otherwise the parsed date is
                            ' converted to RxObj's integer date form.
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(FatturaNode, "DatiGenerali/DatiGeneraliDocumento/Data")) Then
                                DFat = RxObj.DateToGoData(Date.Parse(GetSingleNodeValue(FatturaNode, "DatiGenerali/DatiGeneraliDocumento/Data")))
                            End If

                            ' The total is parsed with a fixed English culture rather than the
                            ' thread culture, so the result does not depend on the machine's
                            ' regional settings; an empty total stays 0.
                            If Not String.IsNullOrEmpty(GetSingleNodeValue(FatturaNode, "DatiGenerali/DatiGeneraliDocumento/ImportoTotaleDocumento")) Then
                                TotFattura = Decimal.Parse(GetSingleNodeValue(FatturaNode, "DatiGenerali/DatiGeneraliDocumento/ImportoTotaleDocumento"), System.Globalization.CultureInfo.CreateSpecificCulture("en-EN"))
                            End If

                            ' A new connection is opened for each body and closed by the Using
                            ' blocks before the attachments are handled.
                            Using CnAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)

                                CnAz.Open()

                                Using CmAz As New SqlCommand("sp_FattureRx_Ins", CnAz)

                                    CmAz.CommandType = CommandType.StoredProcedure
                                    CmAz.CommandTimeout = m_Azienda.CommandTimeout

                                    With CmAz


                                        ' FatturaIdSrv is the server's id of the downloaded item;
                                        ' the new local id comes back through the FatturaId output
                                        ' parameter.
                                        .Parameters.Add("FatturaIdSrv", SqlDbType.Int)
                                        .Parameters("FatturaIdSrv").Direction = ParameterDirection.Input
                                        .Parameters("FatturaIdSrv").Value = GetFattureRx.FattureRx(ia).FatturaId

                                        .Parameters.Add("TpFat", SqlDbType.VarChar, 4)
                                        .Parameters("TpFat").Direction = ParameterDirection.Input
                                        .Parameters("TpFat").Value = TpFat

                                        .Parameters.Add("YFat", SqlDbType.VarChar, 20)
                                        .Parameters("YFat").Direction = ParameterDirection.Input
                                        .Parameters("YFat").Value = YFat

                                        .Parameters.Add("DFat", SqlDbType.Int)
                                        .Parameters("DFat").Direction = ParameterDirection.Input
                                        .Parameters("DFat").Value = DFat


                                        .Parameters.Add("TotFattura", SqlDbType.Decimal)
                                        .Parameters("TotFattura").Direction = ParameterDirection.Input
                                        .Parameters("TotFattura").Precision = 18
                                        .Parameters("TotFattura").Scale = 5
                                        .Parameters("TotFattura").Value = TotFattura

                                        .Parameters.Add("CodDestinatario", SqlDbType.VarChar, 7)
                                        .Parameters("CodDestinatario").Direction = ParameterDirection.Input
                                        .Parameters("CodDestinatario").Value = GetFattureRx.FattureRx(ia).CodDestinatario

                                        .Parameters.Add("IdentificativoSdI", SqlDbType.VarChar, 12)
                                        .Parameters("IdentificativoSdI").Direction = ParameterDirection.Input
                                        .Parameters("IdentificativoSdI").Value = GetFattureRx.FattureRx(ia).IdentificativoSdI

                                        .Parameters.Add("NomeFile", SqlDbType.VarChar, 100)
                                        .Parameters("NomeFile").Direction = ParameterDirection.Input
                                        .Parameters("NomeFile").Value = GetFattureRx.FattureRx(ia).NomeFile

                                        .Parameters.Add("NomeFileXml", SqlDbType.VarChar, 100)
                                        .Parameters("NomeFileXml").Direction = ParameterDirection.Input
                                        .Parameters("NomeFileXml").Value = GetFattureRx.FattureRx(ia).NomeFileXml

                                        .Parameters.Add("NomeFileMetadati", SqlDbType.VarChar, 100)
                                        .Parameters("NomeFileMetadati").Direction = ParameterDirection.Input
                                        .Parameters("NomeFileMetadati").Value = GetFattureRx.FattureRx(ia).NomeFileMetadati

                                        .Parameters.Add("DRicezione", SqlDbType.Int)
                                        .Parameters("DRicezione").Direction = ParameterDirection.Input
                                        .Parameters("DRicezione").Value = GetFattureRx.FattureRx(ia).DRicezione

                                        .Parameters.Add("TRicezione", SqlDbType.Int)
                                        .Parameters("TRicezione").Direction = ParameterDirection.Input
                                        .Parameters("TRicezione").Value = GetFattureRx.FattureRx(ia).TRicezione

                                        .Parameters.Add("Risposta", SqlDbType.VarChar, 4)
                                        .Parameters("Risposta").Direction = ParameterDirection.Input
                                        .Parameters("Risposta").Value = GetFattureRx.FattureRx(ia).Risposta

                                        .Parameters.Add("Esito", SqlDbType.VarChar, 4)
                                        .Parameters("Esito").Direction = ParameterDirection.Input
                                        .Parameters("Esito").Value = GetFattureRx.FattureRx(ia).Esito

                                        .Parameters.Add("DEsito", SqlDbType.Int)
                                        .Parameters("DEsito").Direction = ParameterDirection.Input
                                        .Parameters("DEsito").Value = GetFattureRx.FattureRx(ia).DEsito

                                        .Parameters.Add("TEsito", SqlDbType.Int)
                                        .Parameters("TEsito").Direction = ParameterDirection.Input
                                        .Parameters("TEsito").Value = GetFattureRx.FattureRx(ia).TEsito

                                        .Parameters.Add("Firmato", SqlDbType.SmallInt)
                                        .Parameters("Firmato").Direction = ParameterDirection.Input
                                        .Parameters("Firmato").Value = GetFattureRx.FattureRx(ia).Firmato

                                        .Parameters.Add("Zippato", SqlDbType.SmallInt)
                                        .Parameters("Zippato").Direction = ParameterDirection.Input
                                        .Parameters("Zippato").Value = GetFattureRx.FattureRx(ia).Zippato

                                        ' Iso takes the VAT country code read from the supplier's
                                        ' fiscal id.
                                        .Parameters.Add("Iso", SqlDbType.VarChar, 2)
                                        .Parameters("Iso").Direction = ParameterDirection.Input
                                        .Parameters("Iso").Value = PaeseIva

                                        .Parameters.Add("PartitaIva", SqlDbType.VarChar, 28)
                                        .Parameters("PartitaIva").Direction = ParameterDirection.Input
                                        .Parameters("PartitaIva").Value = PartitaIva

                                        .Parameters.Add("CodFiscale", SqlDbType.VarChar, 16)
                                        .Parameters("CodFiscale").Direction = ParameterDirection.Input
                                        .Parameters("CodFiscale").Value = CodFiscale

                                        .Parameters.Add("RagSoc", SqlDbType.VarChar, 50)
                                        .Parameters("RagSoc").Direction = ParameterDirection.Input
                                        .Parameters("RagSoc").Value = RagioneSociale

                                        .Parameters.Add("RagSup", SqlDbType.VarChar, 50)
                                        .Parameters("RagSup").Direction = ParameterDirection.Input
                                        .Parameters("RagSup").Value = RagioneSociale2

                                        .Parameters.Add("Indirizzo", SqlDbType.VarChar, 50)
                                        .Parameters("Indirizzo").Direction = ParameterDirection.Input
                                        .Parameters("Indirizzo").Value = Indirizzo

                                        .Parameters.Add("Cap", SqlDbType.VarChar, 5)
                                        .Parameters("Cap").Direction = ParameterDirection.Input
                                        .Parameters("Cap").Value = Cap

                                        .Parameters.Add("Citta", SqlDbType.VarChar, 50)
                                        .Parameters("Citta").Direction = ParameterDirection.Input
                                        .Parameters("Citta").Value = Citta

                                        .Parameters.Add("Provincia", SqlDbType.VarChar, 50)
                                        .Parameters("Provincia").Direction = ParameterDirection.Input
                                        .Parameters("Provincia").Value = Provincia

                                        .Parameters.Add("Nazione", SqlDbType.VarChar, 2)
                                        .Parameters("Nazione").Direction = ParameterDirection.Input
                                        .Parameters("Nazione").Value = Nazione

                                        ' The stored procedure returns the id of the inserted row
                                        ' here; it keys the attachments, backup and log calls that
                                        ' follow.
                                        .Parameters.Add("FatturaId", SqlDbType.Int)
                                        .Parameters("FatturaId").Direction = ParameterDirection.Output

                                        .ExecuteNonQuery()

                                        FatturaRxId = .Parameters("FatturaId").Value

                                    End With

                                End Using

                            End Using

                            ' Attachments receive the whole XML document, not only the current
                            ' body node.
                            AllegatiFatturaTxRx(False, FatturaRxId, FileXml)

                            ' Clearing the flag limits the backup export to the first body's row
                            ' of each file.
                            If EsisteFatturaXml Then
                                EsisteFatturaXml = False
                                BackupExportFatturaRx(RxObj, FatturaRxId)
                            End If

                            ' Logged against the new local row, unlike the batch-level messages
                            ' logged with id 0.
                            RxObj.WriteLog("R", FatturaRxId, eFatSdiCodErrore.Messaggio, "Fattura ricevuta dal SdI")

                        Next

                    End If

                    ' A commit entry is added for every downloaded item, whether or not it had an
                    ' XML stream or any bodies.
                    Dim Commit As New FatSdi.CommitFatturaRxV10_Type

                    Commit.FatturaId = GetFattureRx.FattureRx(ia).FatturaId
                    ' The environment is "P" only when the parameter is exactly "P"; any other
                    ' value sends "T".
                    Commit.TpAmbiente = IIf(RxObj.ParamFat("TpAmbiente") = "P", "P", "T")

                    'per tutte le fatture eseguo il CommitRx
                    i += 1
                    ReDim Preserve Commits(i)
                    Commits(i) = Commit

                Next

                ' With no commit entries there is nothing to confirm to the server.
                If i = -1 Then Exit Sub

                Dim CommitFattureRx As New FatSdi.CommitFatturaRxOutV10_Type
                ' As with the download call, an exception becomes MsgErrore so success and failure
                ' are decided by one check.
                Try
                    CommitFattureRx = SdiWs.CommitFattureRxV10(CodTrasmittente, AziendaPartitaIva, Commits)

                Catch ex As Exception

                    CommitFattureRx.MsgErrore = ex.Message

                End Try

                ' A failed commit is only logged; the files and rows already written are kept.
                If Not String.IsNullOrEmpty(CommitFattureRx.MsgErrore) Then
                    RxObj.WriteLog("R", 0, eFatSdiCodErrore.Commit, "Errore nel commit delle fatture ricevute - Errore: " & CommitFattureRx.MsgErrore)
                Else 'ora Commit OK
                    RxObj.WriteLog("R", 0, eFatSdiCodErrore.Messaggio, "Le fatture sono state ricevute dal SdI")
                End If

            Catch ex As Exception

                ' Catches file, XML, parsing and database errors alike and records them with the
                ' company database name.
                WriteError("FatSdi-GetFattureRxV10 (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)

            End Try

        End If

    End Sub


    ''' <summary>
    ''' Sends the replies for received invoices whose outcome has been inserted locally, then marks
    ''' them as sent. It runs under the same connector, transmitter code and sync URL checks as the
    ''' download routine and exits early when RxObj reports no such invoices.
    ''' </summary>
    Public Sub PutRisposteRxV10()

        Dim ErrMsg As String = ""

        Dim RxObj As New GoPlusServiceFatSdi.GoFatSdi(m_Azienda, ErrMsg, False)

        If String.IsNullOrEmpty(ErrMsg) Then
            Try

                If RxObj.ParamFat("ConnettoreRx") <> "W" Then Exit Sub
                If String.IsNullOrEmpty(RxObj.ParamFat("CodTrasmittente")) Then Exit Sub
                If String.IsNullOrEmpty(RxObj.ParamFat("UrlSync")) Then Exit Sub

                ' ExistsRx is checked before any connection or web call, so a run with no outcomes
                ' to send does no further work.
                If RxObj.ExistsRx(eFatSdiKeyRx.EsitoInserito) = False Then Exit Sub
                Dim CodTrasmittente As String = RxObj.ParamFat("PaeseTrasmittente") & RxObj.ParamFat("CodTrasmittente")

                Dim Risposte() As FatSdi.RispostaRxV10_Type = Nothing

                Dim SdiWs As New FatSdi.FatSdiWeb()

                ImpostaWs(SdiWs, RxObj.ParamFat("UrlSync"))

                Dim i As Int16 = -1

                Using CnAz As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                    CnAz.Open()
                    ' Top is passed as False together with the EsitoInserito key to select the
                    ' rows whose replies are to be sent.
                    Using CmAz As New SqlCommand("sp_FattureRx_Key", CnAz)
                        CmAz.CommandType = CommandType.StoredProcedure
                        With CmAz

                            .Parameters.Add("Top", SqlDbType.Bit)
                            .Parameters("Top").Direction = ParameterDirection.Input
                            .Parameters("Top").Value = False

                            .Parameters.Add("NumKey", SqlDbType.SmallInt)
                            .Parameters("NumKey").Direction = ParameterDirection.Input
                            .Parameters("NumKey").Value = eFatSdiKeyRx.EsitoInserito

                            Dim dr As SqlDataReader = .ExecuteReader()
                            While dr.Read()
                                Dim Risposta As New FatSdi.RispostaRxV10_Type

                                ' FatturaIdCli is the local row id used afterwards for the state
                                ' update, FatturaIdSrv the server's id, and the reply code is
                                ' trimmed of padding.
                                Risposta.FatturaIdCli = dr("FatturaId")
                                Risposta.FatturaIdSrv = dr("FatturaIdSrv")
                                Risposta.Risposta = dr("Risposta").ToString.Trim

                                ' Risposte grows by one entry per row, leaving i as the last
                                ' index.
                                i += 1
                                ReDim Preserve Risposte(i)
                                Risposte(i) = Risposta
                            End While
                            dr.Close()

                        End With

                    End Using

                End Using

                Dim RisposteOut As New FatSdi.RispostaRxOutV10_Type

                Try
                    ' The company VAT number comes from m_Azienda here, not from a parameter as in
                    ' the download routine.
                    RisposteOut = SdiWs.PutRisposteRxV10(CodTrasmittente, m_Azienda.PartitaIva, Risposte)

                Catch ex As Exception

                    RisposteOut.MsgErrore = ex.Message

                End Try

                ' On success the state of every sent invoice is updated through StatoRx, and the
                ' log line is written once per invoice; the loop reuses i as its index.
                If String.IsNullOrEmpty(RisposteOut.MsgErrore) Then 'funzione OK
                    For i = 0 To Risposte.Length - 1
                        RxObj.StatoRx(Risposte(i).FatturaIdCli)
                        RxObj.WriteLog("R", 0, eFatSdiCodErrore.Messaggio, "Le risposte delle fatture ricevute sono state trasmesse al SdI")
                    Next

                Else 'funzione andata in errore
                    RxObj.WriteLog("R", 0, eFatSdiCodErrore.Trasmissione, "Errore nella trasmissione delle risposte delle fatture ricevute al SdI - Errore: " & RisposteOut.MsgErrore)
                    ' Here i still holds the last index from the reading loop, so WriteTx is
                    ' called once, for the last collected reply, with -1 or empty values for every
                    ' argument except one set to 1.
                    RxObj.WriteTx(Risposte(i).FatturaIdCli, -1, -1, "", "", -1, "", "", "", -1, -1, -1, -1, "", -1, -1, "", "", -1, 1, -1, -1, -1)
                End If

            Catch ex As Exception

                ' Errors from the database read or the state updates end the routine here, with
                ' the company database name in the message.
                WriteError("FatSdi-PutRisposteRxV10 (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Joins a base folder and a server-supplied file name and returns the full path only if it
    ''' stays inside that folder, throwing an IOException otherwise; an empty base means the current
    ''' directory. For example, base "C:\Rx" with name "..\x.xml" resolves to "C:\x.xml" and is
    ''' rejected, and an absolute name elsewhere is rejected as well.
    ''' </summary>
    Private Shared Function CombinaPercorsoRx(ByVal BasePath As String, ByVal NomeFile As String) As String
        Dim BaseFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(BasePath), ".", BasePath))
        Dim FullPath As String = Path.GetFullPath(Path.Combine(BaseFull, NomeFile))
        ' The trailing separator makes the prefix test match whole folder names, so a path under
        ' "C:\Rx2" is not accepted for base "C:\Rx".
        If Not BaseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then BaseFull &= Path.DirectorySeparatorChar
        If Not FullPath.StartsWith(BaseFull, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("Nome file non valido: " & NomeFile)
        End If
        Return FullPath
    End Function

End Class
