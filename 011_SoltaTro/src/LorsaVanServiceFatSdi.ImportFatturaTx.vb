Imports System.IO
Imports System.Xml

Partial Public Class GoPlusServiceFatSdi

    ''' <summary>
    ''' Imports the outgoing invoices found in PathImportTx. StatoTxImportTx and JContoTx are passed
    ''' unchanged to sp_FattureTx_Imp, and AllSubDirImportTx also searches subfolders.
    ''' </summary>
    Private Sub ImportFatturaTx(ByVal PathImportTx As String, ByVal AllSubDirImportTx As Boolean, ByVal StatoTxImportTx As Boolean, ByVal TrasmittenteImportTx As Boolean, ByVal JContoTx As Integer)
        Dim ErrMsg As String = ""
        Dim NomeFileCorrente As String = ""
        ' The constructor reports failures through ErrMsg. A non-empty message ends the import
        ' silently, with no report and no log entry here.
        Dim FatSdi As GoFatSdi = New GoFatSdi(m_Azienda, ErrMsg, False)

        If Not String.IsNullOrEmpty(ErrMsg) Then
            Exit Sub
        End If

        Try
            Dim PathImpTx As String

            If String.IsNullOrEmpty(PathImportTx) Then
                Exit Sub
            End If

            ' Refuse to import from the transmit or receive folder, because every file processed
            ' here is deleted afterwards and would be removed from those folders.
            If String.Compare(PathImportTx, FatSdi.ParamFat("PathTx"), True) = 0 Then
                Exit Sub
            End If

            If String.Compare(PathImportTx, FatSdi.ParamFat("PathRx"), True) = 0 Then
                Exit Sub
            End If

            PathImpTx = PathImportTx

            Dim TxMsg As String = ""
            Dim MailReport As New GoMailReport.GoMailReport
            ' Title is also used as the mail subject.
            Dim Title As String = "Report esiti importazione fatture da trasmettere - " & m_Azienda.RagSoc
            MailReport.ConnectionString = m_Azienda.ConnectionString
            MailReport.DataBaseName = m_Azienda.NomeDb
            MailReport.TableWidth = "1200px"
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("YFat", "Numero fattura", "10%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("DFat", "Data fattura", "5%", GoMailReport.GoMailReportColumn.eVarType.VarDate, "", False, "", "", True, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("RagSoc", "Ragione sociale", "35%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("Citta", "Città", "20%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("PartitaIva", "ID fiscale", "15%", GoMailReport.GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
            MailReport.TableColumnAdd(New GoMailReport.GoMailReportColumn("TotFattura", "Importo Fattura", "15%", GoMailReport.GoMailReportColumn.eVarType.VarNumeric, "2", True, "", "", True, "", False, "", 0))
            MailReport.CssClassAdd(".reportrowerr {font-size:  12px; font-weight: normal; color: #ffffff; background-color: #ff0000;}")
            MailReport.TableTitleBackColor = "#4169e1"
            MailReport.TableTitleForeColor = "#ffffff"
            MailReport.TableRowBackColor = "#f7f7f7"
            MailReport.TableRowForeColor = "#000000"
            MailReport.Title = Title
            MailReport.ReportHtmlStart()

            Dim SearchOpt As Microsoft.VisualBasic.FileIO.SearchOption
            SearchOpt = IIf(AllSubDirImportTx, FileIO.SearchOption.SearchAllSubDirectories, FileIO.SearchOption.SearchTopLevelOnly)
            For Each NomeFileCorrente In My.Computer.FileSystem.GetFiles(PathImpTx, SearchOpt, "*.zip")
                ' Zip contents are always extracted into the top-level import folder, even when
                ' the zip sits in a subfolder, so the listings below pick them up in either search
                ' mode. An entry whose name already exists there is overwritten.
                EstraiArchivio(NomeFileCorrente, PathImpTx)
                File.Delete(NomeFileCorrente)
            Next

            For Each NomeFileCorrente In My.Computer.FileSystem.GetFiles(PathImpTx, SearchOpt)
                ' Files that are neither .xml nor .p7m are reported, logged and deleted, so the
                ' folder keeps only invoice files.
                If Not String.Compare(Path.GetExtension(NomeFileCorrente), ".XML", True) = 0 And Not String.Compare(Path.GetExtension(NomeFileCorrente), ".P7M", True) = 0 Then
                    TxMsg = "Il file " & NomeFileCorrente & " e' stato cancellato dalla cartella perchè non inerente alla procedura d'importazione"
                    MailReport.ReportHtmlRowValue("YFat", "")
                    ' Error rows fill every column, with 0 for the date and the amount and the
                    ' message in the RagSoc column.
                    MailReport.ReportHtmlRowValue("DFat", 0)
                    MailReport.ReportHtmlRowValue("RagSoc", TxMsg)
                    MailReport.ReportHtmlRowValue("Citta", "")
                    MailReport.ReportHtmlRowValue("PartitaIva", "")
                    MailReport.ReportHtmlRowValue("TotFattura", 0)
                    MailReport.ReportHtmlRow("reportrowerr")
                    FatSdi.WriteLog("T", 0, GoPlusServiceFatSdi.eFatSdiCodErrore.Messaggio, TxMsg)
                    File.Delete(NomeFileCorrente)
                End If
            Next

            ' The folder is listed again after the deletions. Files that are not .xml or .p7m and
            ' still show up here are skipped rather than parsed.
            For Each NomeFileCorrente In My.Computer.FileSystem.GetFiles(PathImpTx, SearchOpt)
                If Not String.Compare(Path.GetExtension(NomeFileCorrente), ".XML", True) = 0 And Not String.Compare(Path.GetExtension(NomeFileCorrente), ".P7M", True) = 0 Then
                    Continue For
                End If

                Dim PaeseTrasmittente As String = ""
                Dim CodTrasmittente As String = ""
                Dim PaeseUfficioPA As String = ""
                Dim CodUfficioPA As String = ""
                Dim Iso As String = ""
                Dim PartitaIvaCedente As String = ""
                Dim PartitaIva As String = ""
                Dim CodiceFiscale As String = ""
                Dim RagSoc As String = ""
                Dim RagSup As String = ""
                Dim Nome As String = ""
                Dim Cognome As String = ""
                Dim Indirizzo As String = ""
                Dim NumeroCivico As String = ""
                Dim Cap As String = ""
                Dim Citta As String = ""
                Dim Provincia As String = ""
                Dim Nazione As String = ""
                Dim Firmato As Boolean = False
                Dim NomeFatturaTx As String = ""
                Dim FilePathTx As String = ""
                Dim FilePathFirmare As String = ""
                Dim CopiaFatturaPerFirma As Boolean = True
                Dim NewXmlDoc As XmlDocument = New XmlDocument
                Try
                Dim ArrFile() As Byte = File.ReadAllBytes(NomeFileCorrente)

                ' A .p7m file is decoded into NewXmlDoc by DecriptaFileFirmato. Any other file is
                ' loaded from its bytes as plain XML.
                If String.Compare(Path.GetExtension(NomeFileCorrente), ".P7M", True) = 0 Then
                    Firmato = True
                    DecriptaFileFirmato(NewXmlDoc, ArrFile)
                Else
                    Firmato = False
                    Using MsStream As New MemoryStream(ArrFile)
                        NewXmlDoc.Load(MsStream)
                    End Using
                End If
                Dim CambiaFattura As Boolean = False
                Dim TxMsgErr As String = ""
                PaeseTrasmittente = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/DatiTrasmissione/IdTrasmittente/IdPaese")
                CodTrasmittente = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/DatiTrasmissione/IdTrasmittente/IdCodice")
                CodUfficioPA = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/DatiTrasmissione/CodiceDestinatario")
                Iso = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/IdFiscaleIVA/IdPaese")
                PartitaIvaCedente = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/IdFiscaleIVA/IdCodice")

                ' The seller's country and VAT number must match the company. All rejection
                ' reasons are collected, joined with <br>, so that one red report row lists every
                ' reason before the file is deleted.
                If Not String.Compare(Iso, m_Azienda.Iso, True) = 0 Then
                    TxMsgErr &= IIf(String.IsNullOrEmpty(TxMsgErr), "", "<br>") & "Il file " & Path.GetFileName(NomeFileCorrente) & " e' stato scartato in quanto il Paese Fiscale del cedente/prestatore è errato: " & Iso
                End If

                If Not String.Compare(PartitaIvaCedente, m_Azienda.PartitaIva, True) = 0 Then
                    TxMsgErr &= IIf(String.IsNullOrEmpty(TxMsgErr), "", "<br>") & "Il file " & Path.GetFileName(NomeFileCorrente) & " e' stato scartato in quanto la Partita IVA del cedente/prestatore è errata:" & PartitaIvaCedente
                End If

                ' A transmitter mismatch can be corrected only on unsigned files, because changing
                ' a signed document would invalidate its signature. Signed files, and runs with
                ' TrasmittenteImportTx off, are always checked strictly and discarded on a
                ' mismatch.
                If TrasmittenteImportTx And Not Firmato Then
                    ' String.Compare returns a nonzero value on a mismatch, and that converts to
                    ' True. So a difference in either the country or the code marks the invoice
                    ' for rewriting instead of rejecting it.
                    If String.Compare(PaeseTrasmittente, FatSdi.ParamFat("PaeseTrasmittente"), True) Or String.Compare(CodTrasmittente, FatSdi.ParamFat("CodTrasmittente"), True) Then
                        CambiaFattura = True
                    End If
                Else
                    If Not String.Compare(PaeseTrasmittente, FatSdi.ParamFat("PaeseTrasmittente"), True) = 0 Then
                        TxMsgErr &= IIf(String.IsNullOrEmpty(TxMsgErr), "", "<br>") & "Il file " & Path.GetFileName(NomeFileCorrente) & " e' stato scartato in quanto il Paese del trasmittente è errato: " & PaeseTrasmittente
                    End If
                    If Not String.Compare(CodTrasmittente, FatSdi.ParamFat("CodTrasmittente"), True) = 0 Then
                        TxMsgErr &= IIf(String.IsNullOrEmpty(TxMsgErr), "", "<br>") & "Il file " & Path.GetFileName(NomeFileCorrente) & " e' stato scartato in quanto il codice del trasmittente è errato:" & CodTrasmittente
                    End If
                End If

                If Not String.IsNullOrEmpty(TxMsgErr) Then
                    MailReport.ReportHtmlRowValue("YFat", "")
                    MailReport.ReportHtmlRowValue("DFat", 0)
                    MailReport.ReportHtmlRowValue("RagSoc", TxMsgErr)
                    MailReport.ReportHtmlRowValue("Citta", "")
                    MailReport.ReportHtmlRowValue("PartitaIva", "")
                    MailReport.ReportHtmlRowValue("TotFattura", 0)
                    MailReport.ReportHtmlRow("reportrowerr")
                    FatSdi.WriteLog("T", 0, GoPlusServiceFatSdi.eFatSdiCodErrore.Messaggio, TxMsgErr)
                    File.Delete(NomeFileCorrente)
                    Continue For
                End If

                RagSoc = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/Anagrafica/Denominazione")
                If String.IsNullOrEmpty(RagSoc) Then
                    Nome = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/Anagrafica/Nome")
                    Cognome = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/Anagrafica/Cognome")
                    ' Without Denominazione the name is built as "Cognome Nome". If both parts are
                    ' missing, it is a single space.
                    RagSoc = Cognome & " " & Nome
                End If
                Indirizzo = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/Sede/Indirizzo")
                NumeroCivico = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/Sede/NumeroCivico")
                If Not String.IsNullOrEmpty(NumeroCivico) Then
                    Indirizzo = Indirizzo & ", " & NumeroCivico
                End If
                Cap = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/Sede/CAP")
                Citta = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/Sede/Comune")
                Provincia = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/Sede/Provincia")
                Nazione = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/Sede/Nazione")

                PaeseUfficioPA = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/IdFiscaleIVA/IdPaese")
                PartitaIva = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/IdFiscaleIVA/IdCodice")
                CodiceFiscale = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/CodiceFiscale")
                ' When neither a VAT number nor a tax code is found under DatiAnagrafici, the
                ' fields are read directly under CessionarioCommittente. RagSoc is then replaced
                ' by Denominazione from that level, even if it is empty, which discards any
                ' "Cognome Nome" built above.
                If String.IsNullOrEmpty(PartitaIva) And String.IsNullOrEmpty(CodiceFiscale) Then
                    PaeseUfficioPA = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/IdFiscaleIVA/IdPaese")
                    PartitaIva = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/IdFiscaleIVA/IdCodice")
                    CodiceFiscale = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/CodiceFiscale")
                    RagSoc = GetSingleNodeValue(NewXmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/Denominazione")
                End If

                ' Names longer than 50 characters are split across RagSoc and RagSup, each at most
                ' 50 characters. A 120-character name gives RagSoc = characters 0-49 and RagSup =
                ' characters 50-99, and characters 100-119 are dropped. A 70-character name gives
                ' RagSup = characters 50-69. Trimming runs after the split.
                If RagSoc.Length > 100 Then
                    RagSup = RagSoc.Substring(50, 50).Trim
                    RagSoc = RagSoc.Substring(0, 50).Trim
                ElseIf RagSoc.Length > 50 Then
                    RagSup = RagSoc.Substring(50, RagSoc.Length - 50).Trim
                    RagSoc = RagSoc.Substring(0, 50).Trim
                End If
                If Indirizzo.Length > 50 Then
                    Indirizzo = Indirizzo.Substring(0, 50)
                End If
                ' These truncations keep the values within the sizes of the matching
                ' stored-procedure parameters. Provincia is cut to 2 characters although its
                ' parameter allows 50.
                If Cap.Length > 5 Then
                    Cap = Cap.Substring(0, 5)
                End If
                If Citta.Length > 50 Then
                    Citta = Citta.Substring(0, 50)
                End If
                If Provincia.Length > 2 Then
                    Provincia = Provincia.Substring(0, 2)
                End If
                If Nazione.Length > 2 Then
                    Nazione = Nazione.Substring(0, 2)
                End If

                ' A file can hold several invoice bodies. Each body is stored as its own invoice,
                ' while the buyer and transmitter data read from the header are shared by all of
                ' them.
                For Each MyNode As XmlNode In NewXmlDoc.SelectNodes("//FatturaElettronicaBody")
                    Dim FatturaId As Integer = 0
                    Dim TpFat As String = ""
                    Dim YFat As String = ""
                    Dim DFat As Integer = 0
                    Dim TotFattura As Decimal = 0
                    Dim NomeFlusso As String = ""
                    Dim FatturaTx As Boolean = False

                    TpFat = GetSingleNodeValue(MyNode, "DatiGenerali/DatiGeneraliDocumento/TipoDocumento")
                    YFat = GetSingleNodeValue(MyNode, "DatiGenerali/DatiGeneraliDocumento/Numero")
                    ' DFat stays 0 when the invoice has no date. A date that cannot be parsed
                    ' throws and discards the file.
                    If Not String.IsNullOrEmpty(GetSingleNodeValue(MyNode, "DatiGenerali/DatiGeneraliDocumento/Data")) Then
                        DFat = FatSdi.DateToGoData(DateTime.Parse(GetSingleNodeValue(MyNode, "DatiGenerali/DatiGeneraliDocumento/Data")))
                    End If
                    If Not String.IsNullOrEmpty(GetSingleNodeValue(MyNode, "DatiGenerali/DatiGeneraliDocumento/ImportoTotaleDocumento")) Then
                        ' The amount is parsed with a fixed culture instead of the thread's
                        ' culture, so the result does not depend on the machine's regional
                        ' settings. A missing amount leaves TotFattura at 0.
                        TotFattura = Decimal.Parse(GetSingleNodeValue(MyNode, "DatiGenerali/DatiGeneraliDocumento/ImportoTotaleDocumento"), System.Globalization.CultureInfo.CreateSpecificCulture("en-EN"))
                    End If
                    ' A separate connection is opened for every body. sp_FattureTx_Imp returns the
                    ' new FatturaId, the flow name and whether the invoice goes straight to
                    ' transmission.
                    Using cn1 As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                        cn1.Open()
                        Using cmd1 As New SqlClient.SqlCommand("sp_FattureTx_Imp", cn1)
                            cmd1.CommandType = System.Data.CommandType.StoredProcedure
                            cmd1.CommandTimeout = m_Azienda.CommandTimeout
                            With cmd1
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
                                .Parameters.Add("CodUfficioPA", SqlDbType.VarChar, 7)
                                .Parameters("CodUfficioPA").Direction = ParameterDirection.Input
                                .Parameters("CodUfficioPA").Value = CodUfficioPA
                                .Parameters.Add("Firmato", SqlDbType.Bit)
                                .Parameters("Firmato").Direction = ParameterDirection.Input
                                .Parameters("Firmato").Value = Firmato
                                .Parameters.Add("StatoTxImportTx", SqlDbType.Bit)
                                .Parameters("StatoTxImportTx").Direction = ParameterDirection.Input
                                .Parameters("StatoTxImportTx").Value = StatoTxImportTx
                                .Parameters.Add("JContoTx", SqlDbType.Int)
                                .Parameters("JContoTx").Direction = ParameterDirection.Input
                                .Parameters("JContoTx").Value = JContoTx

                                .Parameters.Add("Iso", SqlDbType.VarChar, 2)
                                .Parameters("Iso").Direction = ParameterDirection.Input
                                .Parameters("Iso").Value = PaeseUfficioPA
                                .Parameters.Add("PartitaIva", SqlDbType.VarChar, 28)
                                .Parameters("PartitaIva").Direction = ParameterDirection.Input
                                .Parameters("PartitaIva").Value = PartitaIva
                                .Parameters.Add("CodFiscale", SqlDbType.VarChar, 16)
                                .Parameters("CodFiscale").Direction = ParameterDirection.Input
                                .Parameters("CodFiscale").Value = CodiceFiscale
                                .Parameters.Add("RagSoc", SqlDbType.VarChar, 50)
                                .Parameters("RagSoc").Direction = ParameterDirection.Input
                                .Parameters("RagSoc").Value = RagSoc
                                .Parameters.Add("RagSup", SqlDbType.VarChar, 50)
                                .Parameters("RagSup").Direction = ParameterDirection.Input
                                .Parameters("RagSup").Value = RagSup
                                .Parameters.Add("Nome", SqlDbType.VarChar, 50)
                                .Parameters("Nome").Direction = ParameterDirection.Input
                                .Parameters("Nome").Value = Nome
                                .Parameters.Add("Cognome", SqlDbType.VarChar, 50)
                                .Parameters("Cognome").Direction = ParameterDirection.Input
                                .Parameters("Cognome").Value = Cognome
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

                                .Parameters.Add("FatturaId", SqlDbType.Int)
                                .Parameters("FatturaId").Direction = ParameterDirection.Output
                                .Parameters.Add("NomeFlusso", SqlDbType.VarChar, 20)
                                .Parameters("NomeFlusso").Direction = ParameterDirection.Output
                                .Parameters.Add("FatturaTx", SqlDbType.Bit)
                                .Parameters("FatturaTx").Direction = ParameterDirection.Output
                                .ExecuteNonQuery()
                                FatturaId = .Parameters("FatturaId").Value
                                NomeFlusso = .Parameters("NomeFlusso").Value.ToString.Trim
                                FatturaTx = .Parameters("FatturaTx").Value
                            End With
                        End Using
                    End Using

                    ' A FatturaId of 0 from sp_FattureTx_Imp means the invoice already exists. It
                    ' is reported in red, and the remaining bodies of the file are still
                    ' processed.
                    If FatturaId = 0 Then
                        TxMsgErr = "La fattura " & YFat & " è stata scartata in quanto è già presente nelle fatture da trasmettere/trasmesse"
                        MailReport.ReportHtmlRowValue("YFat", "")
                        MailReport.ReportHtmlRowValue("DFat", 0)
                        MailReport.ReportHtmlRowValue("RagSoc", TxMsgErr)
                        MailReport.ReportHtmlRowValue("Citta", "")
                        MailReport.ReportHtmlRowValue("PartitaIva", "")
                        MailReport.ReportHtmlRowValue("TotFattura", 0)
                        MailReport.ReportHtmlRow("reportrowerr")
                        FatSdi.WriteLog("T", 0, GoPlusServiceFatSdi.eFatSdiCodErrore.Messaggio, TxMsgErr)
                    Else
                        If CopiaFatturaPerFirma Then
                            CopiaFatturaPerFirma = False
                            If CambiaFattura Then
                                NewXmlDoc.SelectSingleNode("//FatturaElettronicaHeader/DatiTrasmissione/IdTrasmittente/IdPaese").InnerText = FatSdi.ParamFat("PaeseTrasmittente")
                                NewXmlDoc.SelectSingleNode("//FatturaElettronicaHeader/DatiTrasmissione/IdTrasmittente/IdCodice").InnerText = FatSdi.ParamFat("CodTrasmittente")
                                ' ProgressivoInvio takes the part of NomeFlusso after the first
                                ' underscore: "XX_ABC12" gives "ABC12". With no underscore,
                                ' IndexOf returns -1 and the whole name is used.
                                NewXmlDoc.SelectSingleNode("//FatturaElettronicaHeader/DatiTrasmissione/ProgressivoInvio").InnerText = NomeFlusso.Substring(NomeFlusso.IndexOf("_") + 1)
                                ' The rewritten header is saved over the source file before the
                                ' copies below, so those copies carry the new transmitter. Moving
                                ' this save after the copies would send the old values.
                                NewXmlDoc.Save(NomeFileCorrente)
                            End If
                            NomeFatturaTx = NomeFlusso
                            ' With FatturaTx set, the invoice goes straight to the transmit folder
                            ' for its date. Otherwise it goes to PathDaFirmare.
                            If FatturaTx Then
                                FilePathTx = System.IO.Path.Combine(FatSdi.GetPathTxRx(True, DFat), NomeFatturaTx & If(Firmato, ".xml.p7m", ".xml"))
                                ' File.Copy without overwrite throws when the target exists, so
                                ' any previous file with the same name is removed first.
                                If System.IO.File.Exists(FilePathTx) Then System.IO.File.Delete(FilePathTx)
                                System.IO.File.Copy(NomeFileCorrente, FilePathTx)
                            Else
                                ' For a signed invoice, the original .xml.p7m is copied and the
                                ' decoded XML is also saved beside it as .xml under the same flow
                                ' name.
                                If Firmato Then
                                    FilePathTx = System.IO.Path.Combine(FatSdi.ParamFat("PathDaFirmare"), NomeFatturaTx & ".xml.p7m")
                                    If System.IO.File.Exists(FilePathTx) Then System.IO.File.Delete(FilePathTx)
                                    System.IO.File.Copy(NomeFileCorrente, FilePathTx)
                                    FilePathFirmare = System.IO.Path.Combine(FatSdi.ParamFat("PathDaFirmare"), NomeFatturaTx & ".xml")
                                    If System.IO.File.Exists(FilePathFirmare) Then System.IO.File.Delete(FilePathFirmare)
                                    NewXmlDoc.Save(FilePathFirmare)
                                Else
                                    FilePathTx = System.IO.Path.Combine(FatSdi.ParamFat("PathDaFirmare"), NomeFatturaTx & ".xml")
                                    If System.IO.File.Exists(FilePathTx) Then System.IO.File.Delete(FilePathTx)
                                    System.IO.File.Copy(NomeFileCorrente, FilePathTx)
                                End If
                            End If
                        End If

                        Using cn1 As New SqlClient.SqlConnection(m_Azienda.ConnectionStringAzienda)
                            cn1.Open()
                            Using cmd1 As New SqlClient.SqlCommand("sp_FattureTx_ImpUpd", cn1)
                                cmd1.CommandType = System.Data.CommandType.StoredProcedure
                                cmd1.CommandTimeout = m_Azienda.CommandTimeout
                                With cmd1
                                    .Parameters.Add("FatturaId", SqlDbType.Int)
                                    .Parameters("FatturaId").Direction = ParameterDirection.Input
                                    .Parameters("FatturaId").Value = FatturaId
                                    .Parameters.Add("NomeFlusso", SqlDbType.VarChar, 20)
                                    .Parameters("NomeFlusso").Direction = ParameterDirection.Input
                                    .Parameters("NomeFlusso").Value = NomeFatturaTx
                                    .Parameters.Add("NomeFile", SqlDbType.VarChar, 30)
                                    .Parameters("NomeFile").Direction = ParameterDirection.Input
                                    ' Only the file name is stored, limited to 30 characters by
                                    ' the parameter size.
                                    .Parameters("NomeFile").Value = Path.GetFileName(FilePathTx)
                                    .ExecuteNonQuery()
                                End With
                            End Using
                        End Using

                        ' This runs for each accepted body and always receives the whole document.
                        AllegatiFatturaTxRx(True, FatturaId, NewXmlDoc)

                        MailReport.ReportHtmlRowValue("YFat", YFat)
                        MailReport.ReportHtmlRowValue("DFat", DFat)
                        MailReport.ReportHtmlRowValue("RagSoc", RagSoc)
                        MailReport.ReportHtmlRowValue("Citta", Citta)
                        MailReport.ReportHtmlRowValue("PartitaIva", PartitaIva)
                        MailReport.ReportHtmlRowValue("TotFattura", TotFattura)
                        MailReport.ReportHtmlRow("")
                        FatSdi.WriteLog("T", FatturaId, GoPlusServiceFatSdi.eFatSdiCodErrore.Messaggio, "La fattura N. " & YFat & " (" & NomeFileCorrente & ") e' stata importata correttamente")
                    End If
                Next

                ' The source file is deleted after all its bodies are handled, including when
                ' every body was a duplicate. An exception before this point reports, logs and
                ' deletes the file, and the remaining files go on.
                File.Delete(NomeFileCorrente)
                Catch exFile As Exception
                    TxMsg = "Il file " & Path.GetFileName(NomeFileCorrente) & " e' stato scartato per errore: " & exFile.Message
                    MailReport.ReportHtmlRowValue("YFat", "")
                    MailReport.ReportHtmlRowValue("DFat", 0)
                    MailReport.ReportHtmlRowValue("RagSoc", TxMsg)
                    MailReport.ReportHtmlRowValue("Citta", "")
                    MailReport.ReportHtmlRowValue("PartitaIva", "")
                    MailReport.ReportHtmlRowValue("TotFattura", 0)
                    MailReport.ReportHtmlRow("reportrowerr")
                    FatSdi.WriteLog("T", 0, GoPlusServiceFatSdi.eFatSdiCodErrore.Messaggio, TxMsg)
                    If File.Exists(NomeFileCorrente) Then File.Delete(NomeFileCorrente)
                End Try
            Next
            ' The mail is sent only when the report has at least one row, so an empty folder
            ' produces no mail.
            If MailReport.QueryHtmlRowsCount <> 0 Then
                MailSend(m_Azienda, FatSdi.ParamFat("SmtpUserMsg"), "", FatSdi.ParamFat("MailToMsgTx"), "", "", Title, MailReport.HtmlText, "", "", 0)
            End If
        Catch exc As Exception
            WriteError("FatSdi-ImportFattureTx (" & m_Azienda.NomeDb & ") - " & NomeFileCorrente & " - Errore " & exc.Message)
        End Try
    End Sub

End Class
