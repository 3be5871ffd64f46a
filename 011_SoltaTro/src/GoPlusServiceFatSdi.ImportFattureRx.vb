Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports GoNetLibrary
Imports GoNet.GoDBMng.Standard
Imports System.IO.Compression
Imports System.Data.SqlClient
Imports INFO.lib
Imports GoNetLibrary.GoFileLibrary
Imports GoMailReport
Imports System.Globalization
Imports It.InfoCamere.Oc.Standard.Core
Imports It.InfoCamere.Oc.Standard.Exception
Imports It.InfoCamere.Oc.Standard.Fatture
Imports It.InfoCamere.Oc.Standard.Certificato
Imports It.InfoCamere.Oc.Standard.Container
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.X509

Partial Public Class GoPlusServiceFatSdi

    ''' <summary>
    ''' Imports received electronic invoices that are dropped into the configured import folder. Zip
    ''' archives are extracted and removed first, and any file that is not XML or P7M is deleted.
    ''' Each remaining file is loaded as XML, or unwrapped from its CMS signature by
    ''' DecriptaFileFirmato. The buyer is checked against the current company, supplier data is
    ''' extracted, a plain XML copy is saved in the receive archive, and every invoice body in the
    ''' file is stored through sp_FattureRx_Imp. Every outcome, imported or rejected, adds a row to
    ''' one shared HTML report, which is mailed at the end only if it has rows.
    ''' </summary>
    Public Sub ImportFattureRx()

        ' sCodErrApp is passed to the GoFatSdi constructor, and the whole import runs only if it
        ' is still empty afterwards.
        Dim sCodErrApp As String = ""
        Dim oGoFatSdi As New GoFatSdi(m_Azienda, sCodErrApp, False)

        Dim cPathImportRx As String

        If String.IsNullOrEmpty(sCodErrApp) Then
            Try

                ' With no import folder configured, the method does nothing.
                If String.IsNullOrEmpty(oGoFatSdi.ParamFat("PathImportRx")) Then Exit Sub

                ' The import folder must differ, ignoring case, from the transmit folder and the
                ' receive folder. Every file handled here is deleted, so sharing either folder
                ' would wipe its contents.
                If String.Compare(oGoFatSdi.ParamFat("PathImportRx"), oGoFatSdi.ParamFat("PathTx"), True) = 0 Then Exit Sub
                If String.Compare(oGoFatSdi.ParamFat("PathImportRx"), oGoFatSdi.ParamFat("PathRx"), True) = 0 Then Exit Sub

                cPathImportRx = oGoFatSdi.ParamFat("PathImportRx")

                Dim sMessaggio As String = ""
                ' A single report object collects the rows from all three folder scans below.
                Dim oMailReport As New Gomailreport.GoMailReport
                Dim cTitleReport As String = "Report esiti importazione fatture ricevute - " & m_Azienda.RagSoc

                oMailReport.ConnectionString = m_Azienda.ConnectionString
                oMailReport.DataBaseName = m_Azienda.NomeDb

                oMailReport.TableWidth = "1200px"

                ' The column keys here must match the keys passed to ReportHtmlRowValue later. The
                ' widths add up to 100% (10+5+35+20+15+15).
                oMailReport.TableColumnAdd(New GoMailReportColumn("YFat", "Numero fattura", "10%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                oMailReport.TableColumnAdd(New GoMailReportColumn("DFat", "Data fattura", "5%", GoMailReportColumn.eVarType.VarDate, "", False, "", "", True, "", False, "", 0))
                oMailReport.TableColumnAdd(New GoMailReportColumn("RagSoc", "Ragione sociale", "35%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                oMailReport.TableColumnAdd(New GoMailReportColumn("Citta", "Città", "20%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                oMailReport.TableColumnAdd(New GoMailReportColumn("PartitaIva", "ID fiscale", "15%", GoMailReportColumn.eVarType.VarString, "", False, "", "", False, "", False, "", 0))
                oMailReport.TableColumnAdd(New GoMailReportColumn("TotFattura", "Importo Fattura", "15%", GoMailReportColumn.eVarType.VarNumeric, "2", True, "", "", True, "", False, "", 0))

                ' The reportrowerr class highlights rejected or deleted files in red, while
                ' imported invoices use the default row style.
                oMailReport.CssClassAdd(".reportrowerr {font-size: 12px; font-weight: normal; color: #ffffff; background-color: #ff0000;}")

                oMailReport.TableTitleBackColor = "#6b8e23"
                oMailReport.TableTitleForeColor = "#ffffff"
                oMailReport.TableRowBackColor = "#f7f7f7"
                oMailReport.TableRowForeColor = "#000000"

                oMailReport.Title = cTitleReport
                ' Opens the HTML body. Rows are appended from here on, and ReportHtmlEnd closes it
                ' only when at least one row exists.
                oMailReport.ReportHtmlStart()

                ' The AllSubDirImportRx parameter goes through CBool. For example, "True" scans
                ' all subfolders, and a value that cannot convert throws into the outer handler,
                ' which ends the run.
                Dim SearchSubDir As FileIO.SearchOption = IIf(CBool(oGoFatSdi.ParamFat("AllSubDirImportRx")), FileIO.SearchOption.SearchAllSubDirectories, FileIO.SearchOption.SearchTopLevelOnly)

                ' Archives are handled first, so the files they contain are seen by the scans that
                ' follow.
                For Each sFile As String In My.Computer.FileSystem.GetFiles(cPathImportRx, SearchSubDir, "*.zip")

                    ' Contents are extracted into the import root, and then the zip is deleted. An
                    ' exception here is not caught per file, so it ends the whole run.
                    EstraiArchivio(sFile, cPathImportRx)
                    System.IO.File.Delete(sFile)

                Next

                ' solo per gestione anomalie
                ' cancello tutti i file che non sono XML o P7m
                For Each sFile As String In My.Computer.FileSystem.GetFiles(cPathImportRx, SearchSubDir)

                    ' Both extension tests ignore case, so "a.XML" and "b.p7m" are kept while
                    ' "c.pdf" is logged, reported and deleted.
                    If String.Compare(Path.GetExtension(sFile), ".XML", True) <> 0 And String.Compare(Path.GetExtension(sFile), ".P7M", True) <> 0 Then

                        sMessaggio = "Il file " & sFile & " e' stato cancellato dalla cartella perchè non inerente alla procedura d'importazione"

                        oMailReport.ReportHtmlRowValue("YFat", "")
                        ' Error rows carry 0 as the date and amount, because only the message
                        ' column has content.
                        oMailReport.ReportHtmlRowValue("DFat", 0)
                        oMailReport.ReportHtmlRowValue("RagSoc", sMessaggio)
                        oMailReport.ReportHtmlRowValue("Citta", "")
                        oMailReport.ReportHtmlRowValue("PartitaIva", "")
                        oMailReport.ReportHtmlRowValue("TotFattura", 0)

                        oMailReport.ReportHtmlRow("reportrowerr")

                        oGoFatSdi.WriteLog("R", 0, eFatSdiCodErrore.Messaggio, sMessaggio)
                        System.IO.File.Delete(sFile)

                    End If

                Next

                ' The folder is listed again, so this pass sees only the files left after the
                ' cleanup. The extension filter is repeated on the fresh listing.
                For Each cFileName As String In My.Computer.FileSystem.GetFiles(cPathImportRx, SearchSubDir)

                    If String.Compare(Path.GetExtension(cFileName), ".XML", True) <> 0 And String.Compare(Path.GetExtension(cFileName), ".P7M", True) <> 0 Then Continue For

                    ' All per-file values start empty, so nothing carries over from the previous
                    ' file.
                    Dim cIsoSoc As String = ""
                    Dim cPartitaIvaSoc As String = ""
                    Dim cCodFiscSoc As String = ""
                    Dim cCodDestinatario As String = ""
                    Dim cIsoCed As String = ""
                    Dim cPartitaIvaCed As String = ""
                    Dim cCodFiscCed As String = ""
                    Dim cRagSoc As String = ""
                    Dim cRagSup As String = ""
                    Dim cIndirizzo As String = ""
                    Dim cNumCivico As String = ""
                    Dim cCap As String = ""
                    Dim cCitta As String = ""
                    Dim cProv As String = ""
                    Dim cNaz As String = ""
                    Dim bExtP7m As Boolean = False
                    Dim cNomeFileXml As String = ""
                    ' bFirstLoop makes sure the archive copy is written once per file, even when
                    ' the file holds several invoice bodies.
                    Dim bFirstLoop As Boolean = True
                    ' A new document for each file. DecriptaFileFirmato fills it in place for P7M
                    ' files.
                    Dim XmlDoc As New XmlDocument

                    ' The try block covers one file, so a failure rejects and deletes that file
                    ' only, and the loop continues with the next.
                    Try
                    Dim FileSdI As Byte() = File.ReadAllBytes(cFileName)

                    If String.Compare(Path.GetExtension(cFileName), ".P7M", True) = 0 Then
                        bExtP7m = True
                        DecriptaFileFirmato(XmlDoc, FileSdI)
                    Else
                        bExtP7m = False
                        Using stream As New MemoryStream(FileSdI)
                            XmlDoc.Load(stream)
                        End Using
                    End If

                    sMessaggio = ""

                    ' The leading // lets each header path match at any depth below the document
                    ' root.
                    cCodDestinatario = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/DatiTrasmissione/CodiceDestinatario")

                    cIsoSoc = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/IdFiscaleIVA/IdPaese")
                    cPartitaIvaSoc = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/IdFiscaleIVA/IdCodice")
                    cCodFiscSoc = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/DatiAnagrafici/CodiceFiscale")

                    ' Fallback to the IdentificativiFiscali layout when the usual DatiAnagrafici
                    ' path gives no VAT code.
                    If String.IsNullOrEmpty(cPartitaIvaSoc) Then

                        cIsoSoc = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/IdentificativiFiscali/IdFiscaleIVA/IdPaese")
                        cPartitaIvaSoc = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CessionarioCommittente/IdentificativiFiscali/IdFiscaleIVA/IdCodice")

                    End If

                    ' There are three cases. With both buyer identifiers present, either one may
                    ' equal the company's VAT number or tax code. With only the VAT code, that
                    ' code must match one of them. Otherwise only the tax code is compared. A
                    ' later message overwrites an earlier one, so if both the country and the
                    ' identifier fail, only the identifier message is reported.
                    If Not String.IsNullOrEmpty(cPartitaIvaSoc) And Not String.IsNullOrEmpty(cCodFiscSoc) Then

                        ' The buyer's country code must equal the company's Iso, ignoring case.
                        ' For example, "it" matches "IT".
                        If String.Compare(cIsoSoc, m_Azienda.Iso, True) <> 0 Then
                            sMessaggio = "Il file " & Path.GetFileName(cFileName) & " e' stato scartato in quanto il Paese Fiscale del cessionario/committente è errato: " & cIsoSoc
                        End If

                        If String.Compare(cPartitaIvaSoc, m_Azienda.PartitaIva, True) <> 0 And String.Compare(cPartitaIvaSoc, m_Azienda.CodFiscale, True) <> 0 And
                            String.Compare(cCodFiscSoc, m_Azienda.PartitaIva, True) <> 0 And String.Compare(cCodFiscSoc, m_Azienda.CodFiscale, True) <> 0 Then
                            sMessaggio = "Il file " & Path.GetFileName(cFileName) & " e' stato scartato in quanto la Partita IVA del cessionario/committente è errata: " & cPartitaIvaSoc & " - " & cCodFiscSoc
                        End If

                    ElseIf Not String.IsNullOrEmpty(cPartitaIvaSoc) Then

                        If String.Compare(cIsoSoc, m_Azienda.Iso, True) <> 0 Then
                            sMessaggio = "Il file " & Path.GetFileName(cFileName) & " e' stato scartato in quanto il Paese Fiscale del cessionario/committente è errato: " & cIsoSoc
                        End If

                        If String.Compare(cPartitaIvaSoc, m_Azienda.PartitaIva, True) <> 0 And String.Compare(cPartitaIvaSoc, m_Azienda.CodFiscale, True) <> 0 Then
                            sMessaggio = "Il file " & Path.GetFileName(cFileName) & " e' stato scartato in quanto la Partita IVA del cessionario/committente è errata: " & cPartitaIvaSoc
                        End If

                    Else

                        ' The country is not checked in this branch, because no VAT block was
                        ' found.
                        If String.Compare(cCodFiscSoc, m_Azienda.PartitaIva, True) <> 0 And String.Compare(cCodFiscSoc, m_Azienda.CodFiscale, True) <> 0 Then
                            sMessaggio = "Il file " & Path.GetFileName(cFileName) & " e' stato scartato in quanto la Partita IVA del cessionario/committente è errata: " & cCodFiscSoc
                        End If

                    End If

                    ' A rejected file gets a red row and a log entry, and is then deleted before
                    ' the loop moves on, so none of its bodies reach the database.
                    If Not String.IsNullOrEmpty(sMessaggio) Then

                        oMailReport.ReportHtmlRowValue("YFat", "")
                        oMailReport.ReportHtmlRowValue("DFat", 0)
                        oMailReport.ReportHtmlRowValue("RagSoc", sMessaggio)
                        oMailReport.ReportHtmlRowValue("Citta", "")
                        oMailReport.ReportHtmlRowValue("PartitaIva", "")
                        oMailReport.ReportHtmlRowValue("TotFattura", 0)

                        oMailReport.ReportHtmlRow("reportrowerr")

                        oGoFatSdi.WriteLog("R", 0, eFatSdiCodErrore.Messaggio, sMessaggio)
                        System.IO.File.Delete(cFileName)
                        Continue For

                    End If

                    ' The supplier name is the company Denominazione, or the surname and first
                    ' name joined by a space for individuals.
                    cRagSoc = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/Anagrafica/Denominazione")

                    If String.IsNullOrEmpty(cRagSoc) Then
                        cRagSoc = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/Anagrafica/Cognome") & " " &
                                GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/Anagrafica/Nome")
                    End If
                    cIndirizzo = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/Sede/Indirizzo")

                    cNumCivico = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/Sede/NumeroCivico")

                    If Not String.IsNullOrEmpty(cNumCivico) Then
                        ' The street number is appended before truncation. For example, "Via Roma"
                        ' and "12" become "Via Roma, 12".
                        cIndirizzo &= ", " & cNumCivico
                    End If

                    cCap = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/Sede/CAP")
                    cCitta = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/Sede/Comune")
                    cProv = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/Sede/Provincia")
                    cNaz = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/Sede/Nazione")


                    cIsoCed = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/IdFiscaleIVA/IdPaese")

                    cPartitaIvaCed = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/IdFiscaleIVA/IdCodice")

                    cCodFiscCed = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/DatiAnagrafici/CodiceFiscale")


                    ' When neither supplier identifier is found under DatiAnagrafici, the code
                    ' reads them directly under CedentePrestatore. In that layout the name is also
                    ' replaced by that block's Denominazione.
                    If String.IsNullOrEmpty(cPartitaIvaCed) And String.IsNullOrEmpty(cCodFiscCed) Then

                        cIsoCed = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/IdFiscaleIVA/IdPaese")

                        cPartitaIvaCed = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/IdFiscaleIVA/IdCodice")

                        cCodFiscCed = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/CodiceFiscale")

                        cRagSoc = GetSingleNodeValue(XmlDoc, "//FatturaElettronicaHeader/CedentePrestatore/Denominazione")

                    End If

                    ' The name is split into two 50-character fields to fit the RagSoc and RagSup
                    ' parameters. For a 120-character name, characters 0–49 go to RagSoc, 50–99 go
                    ' to RagSup, and the last 20 are dropped. For a 70-character name, RagSup gets
                    ' characters 50–69. Trimming afterwards can make either part shorter than 50.
                    If cRagSoc.Length > 100 Then
                        cRagSup = cRagSoc.Substring(50, 50).Trim
                        cRagSoc = cRagSoc.Substring(0, 50).Trim
                    ElseIf cRagSoc.Length > 50 Then
                        cRagSup = cRagSoc.Substring(50, cRagSoc.Length - 50).Trim
                        cRagSoc = cRagSoc.Substring(0, 50).Trim
                    End If

                    ' The truncations below follow the parameter sizes: address 50, postal code 5,
                    ' city 50, country 2. The province is cut to 2 characters, even though its
                    ' parameter allows 50.
                    If cIndirizzo.Length > 50 Then
                        cIndirizzo = cIndirizzo.Substring(0, 50)
                    End If

                    If cCap.Length > 5 Then
                        cCap = cCap.Substring(0, 5)
                    End If

                    If cCitta.Length > 50 Then
                        cCitta = cCitta.Substring(0, 50)
                    End If

                    If cProv.Length > 2 Then
                        cProv = cProv.Substring(0, 2)
                    End If

                    If cNaz.Length > 2 Then
                        cNaz = cNaz.Substring(0, 2)
                    End If

                    ' Several invoice bodies can share one header, so each body becomes its own
                    ' stored-procedure call, with the same supplier data.
                    For Each xmlNodeBody As XmlNode In XmlDoc.SelectNodes("//FatturaElettronicaBody")

                        Dim nFatId As Integer = 0
                        Dim cTpFatt As String = ""
                        Dim cNumeroFatt As String = ""
                        Dim nDFat As Integer = 0
                        Dim nTotFattura As Decimal = 0

                        ' Body paths are relative to the current FatturaElettronicaBody node, so
                        ' values are never taken from a sibling body.
                        cTpFatt = GetSingleNodeValue(xmlNodeBody, "DatiGenerali/DatiGeneraliDocumento/TipoDocumento")

                        cNumeroFatt = GetSingleNodeValue(xmlNodeBody, "DatiGenerali/DatiGeneraliDocumento/Numero")

                        ' The date is read only when present, so a missing date leaves nDFat at 0.
                        ' DateToGoData turns the parsed Date into the integer sent as DFat.
                        If Not String.IsNullOrEmpty(GetSingleNodeValue(xmlNodeBody, "DatiGenerali/DatiGeneraliDocumento/Data")) Then
                            nDFat = oGoFatSdi.DateToGoData(Date.Parse(GetSingleNodeValue(xmlNodeBody, "DatiGenerali/DatiGeneraliDocumento/Data")))
                        End If

                        If Not String.IsNullOrEmpty(GetSingleNodeValue(xmlNodeBody, "DatiGenerali/DatiGeneraliDocumento/ImportoTotaleDocumento")) Then
                            ' The total is parsed with an English culture, so "." is the decimal
                            ' separator. For example, "1220.50" becomes 1220.50. A missing total
                            ' stays 0.
                            nTotFattura = Decimal.Parse(GetSingleNodeValue(xmlNodeBody, "DatiGenerali/DatiGeneraliDocumento/ImportoTotaleDocumento"), CultureInfo.CreateSpecificCulture("en-EN"))
                        End If

                        ' Only the first body's date chooses the archive folder through
                        ' GetPathTxRx(False, nDFat), so every body of a multi-invoice file is
                        ' filed together.
                        If bFirstLoop Then
                            bFirstLoop = False

                            If bExtP7m Then
                                ' For a signed file, the original P7M is also copied into the
                                ' archive under its own name, replacing any file already there.
                                cNomeFileXml = Path.Combine(oGoFatSdi.GetPathTxRx(False, nDFat), Path.GetFileName(cFileName))

                                If File.Exists(cNomeFileXml) Then File.Delete(cNomeFileXml)
                                File.Copy(cFileName, cNomeFileXml)

                            End If
                            ' The saved name is derived by stripping a trailing .p7m and then a
                            ' trailing .xml before adding .xml back. For example,
                            ' "fattura.xml.p7m" becomes "fattura.xml", and "fattura.XML" becomes
                            ' "fattura.xml".
                            cNomeFileXml = Path.GetFileName(cFileName)

                            If cNomeFileXml.Length > 4 AndAlso String.Compare(cNomeFileXml.Substring(cNomeFileXml.Length - 4, 4), ".P7M", True) = 0 Then
                                cNomeFileXml = cNomeFileXml.Substring(0, cNomeFileXml.Length - 4)
                            End If

                            If cNomeFileXml.Length > 4 AndAlso String.Compare(cNomeFileXml.Substring(cNomeFileXml.Length - 4, 4), ".XML", True) = 0 Then
                                cNomeFileXml = cNomeFileXml.Substring(0, cNomeFileXml.Length - 4)
                            End If

                            cNomeFileXml &= ".xml"
                            cNomeFileXml = Path.Combine(oGoFatSdi.GetPathTxRx(False, nDFat), cNomeFileXml)

                            If File.Exists(cNomeFileXml) Then File.Delete(cNomeFileXml)
                            ' The saved XML is the decoded content, so for P7M files it contains
                            ' no signature envelope. An existing file of that name is replaced.
                            XmlDoc.Save(cNomeFileXml)

                        End If

                        ' A new connection is opened for each body and closed by Using before the
                        ' next body.
                        Using cn As New SqlConnection(m_Azienda.ConnectionStringAzienda)
                            cn.Open()

                            Using oCmd As New SqlCommand("sp_FattureRx_Imp", cn)
                                oCmd.CommandType = CommandType.StoredProcedure
                                oCmd.CommandTimeout = m_Azienda.CommandTimeout
                                With oCmd
                                    .Parameters.Add("TpFat", SqlDbType.VarChar, 4)
                                    .Parameters("TpFat").Direction = ParameterDirection.Input
                                    .Parameters("TpFat").Value = cTpFatt

                                    .Parameters.Add("YFat", SqlDbType.VarChar, 20)
                                    .Parameters("YFat").Direction = ParameterDirection.Input
                                    .Parameters("YFat").Value = cNumeroFatt

                                    .Parameters.Add("DFat", SqlDbType.Int)
                                    .Parameters("DFat").Direction = ParameterDirection.Input
                                    .Parameters("DFat").Value = nDFat

                                    .Parameters.Add("TotFattura", SqlDbType.Decimal)
                                    .Parameters("TotFattura").Direction = ParameterDirection.Input
                                    .Parameters("TotFattura").Precision = 18
                                    .Parameters("TotFattura").Scale = 5
                                    .Parameters("TotFattura").Value = nTotFattura

                                    ' The parameter sizes set how long each value may be. The
                                    ' supplier fields were trimmed above to fit them.
                                    .Parameters.Add("CodDestinatario", SqlDbType.VarChar, 7)
                                    .Parameters("CodDestinatario").Direction = ParameterDirection.Input
                                    .Parameters("CodDestinatario").Value = cCodDestinatario

                                    .Parameters.Add("NomeFile", SqlDbType.VarChar, 100)
                                    .Parameters("NomeFile").Direction = ParameterDirection.Input
                                    .Parameters("NomeFile").Value = Path.GetFileName(cFileName)

                                    .Parameters.Add("NomeFileXml", SqlDbType.VarChar, 100)
                                    .Parameters("NomeFileXml").Direction = ParameterDirection.Input
                                    .Parameters("NomeFileXml").Value = Path.GetFileName(cNomeFileXml)

                                    ' Firmato tells the procedure whether the source was a signed
                                    ' P7M file.
                                    .Parameters.Add("Firmato", SqlDbType.SmallInt)
                                    .Parameters("Firmato").Direction = ParameterDirection.Input
                                    ' The caller of DecriptaFileFirmato must pass the raw bytes
                                    ' exactly as read from disk.
                                    .Parameters("Firmato").Value = bExtP7m

                                    .Parameters.Add("Iso", SqlDbType.VarChar, 2)
                                    .Parameters("Iso").Direction = ParameterDirection.Input
                                    .Parameters("Iso").Value = cIsoCed

                                    .Parameters.Add("PartitaIva", SqlDbType.VarChar, 28)
                                    .Parameters("PartitaIva").Direction = ParameterDirection.Input
                                    .Parameters("PartitaIva").Value = cPartitaIvaCed

                                    .Parameters.Add("CodFiscale", SqlDbType.VarChar, 16)
                                    .Parameters("CodFiscale").Direction = ParameterDirection.Input
                                    .Parameters("CodFiscale").Value = cCodFiscCed

                                    .Parameters.Add("RagSoc", SqlDbType.VarChar, 50)
                                    .Parameters("RagSoc").Direction = ParameterDirection.Input
                                    .Parameters("RagSoc").Value = cRagSoc

                                    .Parameters.Add("RagSup", SqlDbType.VarChar, 50)
                                    .Parameters("RagSup").Direction = ParameterDirection.Input
                                    .Parameters("RagSup").Value = cRagSup

                                    .Parameters.Add("Indirizzo", SqlDbType.VarChar, 50)
                                    .Parameters("Indirizzo").Direction = ParameterDirection.Input
                                    .Parameters("Indirizzo").Value = cIndirizzo

                                    .Parameters.Add("Cap", SqlDbType.VarChar, 5)
                                    .Parameters("Cap").Direction = ParameterDirection.Input
                                    .Parameters("Cap").Value = cCap

                                    .Parameters.Add("Citta", SqlDbType.VarChar, 50)
                                    .Parameters("Citta").Direction = ParameterDirection.Input
                                    .Parameters("Citta").Value = cCitta

                                    .Parameters.Add("Provincia", SqlDbType.VarChar, 50)
                                    .Parameters("Provincia").Direction = ParameterDirection.Input
                                    .Parameters("Provincia").Value = cProv

                                    .Parameters.Add("Nazione", SqlDbType.VarChar, 2)
                                    .Parameters("Nazione").Direction = ParameterDirection.Input
                                    .Parameters("Nazione").Value = cNaz

                                    ' The procedure returns the new invoice id through this output
                                    ' parameter. The id is used for attachments, the report and
                                    ' the log.
                                    .Parameters.Add("FatturaId", SqlDbType.Int)
                                    .Parameters("FatturaId").Direction = ParameterDirection.Output

                                    .ExecuteNonQuery()

                                    ' If the procedure leaves the id null, CInt throws and the
                                    ' per-file handler rejects the file.
                                    nFatId = CInt(.Parameters("FatturaId").Value)

                                End With
                            End Using

                        End Using

                        ' Receives the new invoice id and the whole document, not just the current
                        ' body.
                        AllegatiFatturaTxRx(False, nFatId, XmlDoc)

                        oMailReport.ReportHtmlRowValue("YFat", cNumeroFatt)
                        oMailReport.ReportHtmlRowValue("DFat", nDFat)
                        oMailReport.ReportHtmlRowValue("RagSoc", cRagSoc)
                        oMailReport.ReportHtmlRowValue("Citta", cCitta)
                        oMailReport.ReportHtmlRowValue("PartitaIva", cPartitaIvaCed)
                        oMailReport.ReportHtmlRowValue("TotFattura", nTotFattura)

                        ' An empty class name gives imported invoices the default row style.
                        oMailReport.ReportHtmlRow("")

                        oGoFatSdi.WriteLog("R", nFatId, eFatSdiCodErrore.Messaggio, "La fattura N. " & cNumeroFatt & " (" & cFileName & ") e' stata importata correttamente")

                    Next

                    ' The source file is deleted only after all bodies are stored. If a later body
                    ' fails, the earlier ones stay in the database and the catch below still
                    ' deletes the file.
                    System.IO.File.Delete(cFileName)

                    Catch exFile As Exception

                        ' The exception text becomes the report message, so any failure with this
                        ' file is reported under its file name.
                        sMessaggio = "Il file " & Path.GetFileName(cFileName) & " e' stato scartato per errore: " & exFile.Message

                        oMailReport.ReportHtmlRowValue("YFat", "")
                        oMailReport.ReportHtmlRowValue("DFat", 0)
                        oMailReport.ReportHtmlRowValue("RagSoc", sMessaggio)
                        oMailReport.ReportHtmlRowValue("Citta", "")
                        oMailReport.ReportHtmlRowValue("PartitaIva", "")
                        oMailReport.ReportHtmlRowValue("TotFattura", 0)

                        oMailReport.ReportHtmlRow("reportrowerr")

                        oGoFatSdi.WriteLog("R", 0, eFatSdiCodErrore.Messaggio, sMessaggio)
                        ' The file may already be gone if the failure came after deletion, so
                        ' existence is checked first.
                        If File.Exists(cFileName) Then File.Delete(cFileName)

                    End Try

                Next

                ' The report is closed and mailed only if some row was written. Sender and
                ' recipients come from the SmtpUserMsg and MailToMsgRx parameters.
                If oMailReport.QueryHtmlRowsCount <> 0 Then

                    oMailReport.ReportHtmlEnd()
                    MailSend(m_Azienda, oGoFatSdi.ParamFat("SmtpUserMsg"), "", oGoFatSdi.ParamFat("MailToMsgRx"), "", "", cTitleReport, oMailReport.HtmlText,
                             "", "", 0)

                End If

            Catch ex As Exception

                ' Failures outside the per-file handling, such as extraction, configuration or
                ' mail errors, are logged with the database name and stop the run.
                WriteError("FatSdi-ImportFattureRx (" & m_Azienda.NomeDb & ") - Errore " & ex.Message)

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Unwraps a PKCS#7/CMS signed file and loads its signed content into XmlDoc. Binary DER is
    ''' tried first. If that fails, the bytes are treated as Base64 text and decoded before parsing.
    ''' Only the second failure is rethrown, so the caller's per-file handler rejects the file. The
    ''' signature itself is not verified here, only the content is extracted.
    ''' </summary>
    Private Sub DecriptaFileFirmato(ByRef XmlDoc As XmlDocument, ByRef FileSdI As Byte())

        Try

            Using stream As New MemoryStream(FileSdI)

                ' Parsing the raw bytes as CMS data throws for Base64-encoded envelopes, which
                ' sends control to the second attempt.
                Dim sigData As CmsSignedData = New CmsSignedData(stream)

                Using fileStream As New MemoryStream()

                    sigData.SignedContent.Write(fileStream)
                    ' Write leaves the stream at its end, so it is rewound before XmlDoc reads it.
                    fileStream.Position = 0

                    XmlDoc.Load(fileStream)
                    ' Leaving here keeps the second attempt from running once the binary form has
                    ' loaded.
                    Exit Sub

                End Using

            End Using

        Catch ex As Exception
            'Non è un formato firmato digitalmente pkcs#7
        End Try

        Try

            Using stream As New MemoryStream(FileSdI)

                ' The second attempt decodes the whole file from Base64 before parsing it as CMS
                ' data.
                Dim sigData As CmsSignedData = New CmsSignedData(Org.BouncyCastle.Utilities.Encoders.Base64.Decode(FileSdI))

                Using fileStream As New MemoryStream()

                    sigData.SignedContent.Write(fileStream)
                    fileStream.Position = 0

                    ' If this load also fails, the exception reaches the Throw below, so the
                    ' caller never receives an empty document.
                    XmlDoc.Load(fileStream)

                End Using

            End Using

        Catch ex As Exception
            'Non è un formato firmato digitalmente con busta pkcs7.
            Throw
        End Try

    End Sub

End Class
