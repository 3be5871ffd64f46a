Imports System.IO
Imports GoMailReport
Imports SoltaTro

' GoPlusServiceFatSdi as 012 runs it (FatSdiTxSync, FatSdiRxSync, FatSdiDebug) against
' the SQL Server, SdI web service (stubs/fatsdi) and SMTP stand-ins.
Public Class FatSdiSyncTests
    Implements IDisposable

    ''' <summary>
    ''' Each field is created per test instance, and xUnit makes a new instance for each test, so
    ''' every test gets its own database server, mail sink, service process and folders. The
    ''' SqlStandIn constructor also points the registry value Connessione at this server.
    ''' </summary>
    Private ReadOnly m_Sql As New SqlStandIn()
    Private ReadOnly m_Smtp As New SmtpSink()
    ''' <summary>
    ''' Port and data folder of fatsdiweb.py: tests drop received invoices into its rx subfolder and
    ''' read transmitted files from its tx subfolder, where each is saved with a numeric prefix such
    ''' as 1_.
    ''' </summary>
    Private ReadOnly m_SdiPort As Integer = FreePort()
    Private ReadOnly m_SdiDir As String = NewTempDir()
    Private ReadOnly m_Sdi As Process
    ''' <summary>
    ''' Company folder: Dir creates the Tx, Rx, DaFirmare, Firmate and import folders under it, and
    ''' archived files land in its Tx and Rx subfolders by year and month.
    ''' </summary>
    Private ReadOnly m_Dir As String = NewTempDir()
    Private ReadOnly m_Azienda As GoAzienda

    Public Sub New()
        ' Relative paths the service opens resolve against the current directory, so it is set to
        ' the folder of the service assembly before anything runs.
        Environment.CurrentDirectory = Path.GetDirectoryName(GetType(GoPlusServiceFatSdi).Assembly.Location)
        ' StartListening returns once the port accepts connections, and throws if the script exits
        ' first or 20 seconds pass.
        m_Sdi = StartListening(Python, """" & Path.Combine(RepoRoot(), "stubs", "fatsdi", "fatsdiweb.py") & """ " & m_SdiPort & " """ & m_SdiDir & """", m_SdiPort)
        ' AZ1 is also the database name the tests seed and query. The VAT code 01234567890 is the
        ' buyer that received-invoice imports must match, and Azienda Uno ends every report
        ' subject.
        m_Azienda = New GoAzienda("AZ1", "Azienda Uno", "IT", "01234567890", "01234567890", "AZ1", m_Dir, m_Sql.ConnectionString, 30, False)
        ' Account MSG, in database Plus, sends through the sink with an empty user and password.
        m_Sql.Execute("Plus", "INSERT INTO SmtpUsers (SmtpUser, MailServer, MailFrom, MailUser, MailPassword, MailPort, MailSsl, MailImpSsl, MailProtocol) " &
                      "VALUES ('MSG', '127.0.0.1', 'fatture@azienda.example', '', '', " & m_Smtp.Port & ", 0, 0, '')")
        ' ParamFat points the service at the SdI port and the folders above, and uses MSG for both
        ' report and customer mails. In the subject template, #NFT# becomes the invoice number and
        ' #DFT# its date as dd/MM/yyyy, as the first test's customer mail shows. DocTes, Sequenze
        ' and CliFor link DocId 10 to customer C 1, whose mail address and attachment setting
        ' yield the customer mail with the PDF.
        m_Sql.Execute("AZ1", "INSERT INTO ParamFat (ConnettoreTx, ConnettoreRx, CodTrasmittente, UrlSync, PathTx, PathRx, PathDaFirmare, PathFirmate, " &
            "UtentePdf, PrinterPdf, SmtpUserMsg, SmtpUserCli, MailToMsgTx, MailToMsgRx, MailObjCli, MailMsgCli) VALUES ('W', 'W', '01234567890', " &
            "'http://127.0.0.1:" & m_SdiPort & "', '" & Dir("Tx") & "', '" & Dir("Rx") & "', '" & Dir("DaFirmare") & "', '" & Dir("Firmate") & "', " &
            "'ADM', 'PDF', 'MSG', 'MSG', 'ufficio@azienda.example', 'ufficio@azienda.example', 'Fattura #NFT# del #DFT#', 'In allegato la fattura #NFT#');" &
            "INSERT INTO DocTes (DocId, TpDoc, JSeqDoc) VALUES (10, 'FV', 'A');" &
            "INSERT INTO Sequenze (TpSeq, JSeq, FileFrsFatPA) VALUES ('FV', 'A', 'FATTURA');" &
            "INSERT INTO CliFor (TpConto, JConto, RagSoc, TpAllegatoXmlPA, MailToPA, TpMailAttachPA) VALUES ('C', 1, 'Rossi', 'S', 'rossi@cliente.example', 'P')")
    End Sub

    ''' <summary>
    ''' Creates the folder if needed (a no-op when it exists) and returns its path, so it can be
    ''' used inline in SQL text and file names.
    ''' </summary>
    Private Function Dir(Name As String) As String
        Dim Result As String = Path.Combine(m_Dir, Name)
        Directory.CreateDirectory(Result)
        Return Result
    End Function

    ''' <summary>
    ''' Minimal FatturaPA 1.2 document. Cedente is both the transmitter and the seller's VAT code,
    ''' and Cessionario is the buyer's. The seller is named "Fornitore " plus Cedente with its seat
    ''' in Milano; Numero becomes YFat, Data in yyyy-MM-dd form becomes the integer yyyyMMdd in
    ''' DFat, and the total is 122.00.
    ''' </summary>
    Private Shared Function Fattura(Cedente As String, Cessionario As String, Numero As String, Data As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?><p:FatturaElettronica xmlns:p=""http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"" versione=""FPR12"">" &
            "<FatturaElettronicaHeader><DatiTrasmissione><IdTrasmittente><IdPaese>IT</IdPaese><IdCodice>" & Cedente & "</IdCodice></IdTrasmittente><CodiceDestinatario>0000000</CodiceDestinatario></DatiTrasmissione>" &
            "<CedentePrestatore><DatiAnagrafici><IdFiscaleIVA><IdPaese>IT</IdPaese><IdCodice>" & Cedente & "</IdCodice></IdFiscaleIVA><Anagrafica><Denominazione>Fornitore " & Cedente & "</Denominazione></Anagrafica></DatiAnagrafici>" &
            "<Sede><Indirizzo>Via Roma 1</Indirizzo><CAP>20100</CAP><Comune>Milano</Comune><Provincia>MI</Provincia><Nazione>IT</Nazione></Sede></CedentePrestatore>" &
            "<CessionarioCommittente><DatiAnagrafici><IdFiscaleIVA><IdPaese>IT</IdPaese><IdCodice>" & Cessionario & "</IdCodice></IdFiscaleIVA><Anagrafica><Denominazione>Cliente</Denominazione></Anagrafica></DatiAnagrafici></CessionarioCommittente>" &
            "</FatturaElettronicaHeader><FatturaElettronicaBody><DatiGenerali><DatiGeneraliDocumento><TipoDocumento>TD01</TipoDocumento><Data>" & Data & "</Data>" &
            "<Numero>" & Numero & "</Numero><ImportoTotaleDocumento>122.00</ImportoTotaleDocumento></DatiGeneraliDocumento></DatiGenerali></FatturaElettronicaBody></p:FatturaElettronica>"
    End Function

    ''' <summary>
    ''' First row of the query; an empty result throws rather than returning Nothing.
    ''' </summary>
    Private Function Row(Db As String, Sql As String) As DataRow
        Return m_Sql.Query(Db, Sql).Rows(0)
    End Function

    <Fact>
    Public Sub TxSyncSendsTheInvoiceAndRxSyncTakesItsReceiptAndMailsTheCustomer()
        ' DocId 10 ties the row to the seeded DocTes and customer; NomeFlusso is also the stem of
        ' the XML placed in DaFirmare next.
        m_Sql.Execute("AZ1", "INSERT INTO FattureTx (DocId, TpConto, JConto, YFat, DFat, NomeFlusso, TpFirma, GeneraPdf, Stato) VALUES (10, 'C', 1, '15', 20260310, 'IT01234567890_00010', 'N', 1, 1)")
        File.WriteAllText(Path.Combine(Dir("DaFirmare"), "IT01234567890_00010.xml"), Fattura("01234567890", "09876543210", "15", "2026-03-10"))
        Dim FatSdi As New GoPlusServiceFatSdi(m_Azienda, m_Dir, False, Nothing)

        ' One TxSync pass sends the file. It sets state TrasmessaAE, stores the identifier
        ' returned by the service, writes a NomeAttachment for the generated PDF into the sent
        ' file, and archives a copy under Tx by the invoice's year and month.
        FatSdi.FatSdiTxSync()

        Dim Tx As DataRow = Row("AZ1", "SELECT * FROM FattureTx")
        Assert.Equal(CShort(GoPlusServiceFatSdi.eFatSdiStatoTx.TrasmessaAE), CShort(Tx("Stato")))
        Assert.Equal("000000001", Tx("IdentificativoSdI"))
        Dim Sent As String = File.ReadAllText(Path.Combine(m_SdiDir, "tx", "1_IT01234567890_00010.xml"))
        Assert.Contains("<NomeAttachment>IT01234567890_00010.pdf</NomeAttachment>", Sent)
        Assert.True(File.Exists(Path.Combine(m_Dir, "Tx", "2026", "03", "IT01234567890_00010.xml")))

        ' RxSync picks up the receipt. The row moves to Consegnata and an RC message row is
        ' stored; the customer is mailed once with the filled-in subject and the PDF, MailMsg is
        ' set to 1, and a report goes to the office address.
        FatSdi.FatSdiRxSync()

        Tx = Row("AZ1", "SELECT * FROM FattureTx")
        Assert.Equal(CShort(GoPlusServiceFatSdi.eFatSdiStatoTx.Consegnata), CShort(Tx("Stato")))
        Assert.Equal("RC", Row("AZ1", "SELECT TpMsg FROM FattureTxMsg")(0))
        ' Single with a filter: exactly one mail names the customer's address.
        Dim ToCustomer As String = m_Smtp.Messages().Single(Function(m) m.Contains("rossi@cliente.example"))
        Assert.Contains("Subject: Fattura 15 del 10/03/2026", ToCustomer)
        Assert.Contains("IT01234567890_00010.pdf", ToCustomer)
        Assert.Equal(1S, CShort(Row("AZ1", "SELECT MailMsg FROM FattureTxMsg")(0)))
        Dim Report As String = m_Smtp.Messages().Single(Function(m) m.Contains("To: ufficio@azienda.example"))
        Assert.Contains("Subject: Report esiti trasmissione fatture al Sistema di Interscambio - Azienda Uno", Report)
    End Sub

    ''' <summary>A PKCS#12 key file with a self-signed RSA certificate, in the legacy encryption Mono reads.</summary>
    Private Function KeyFile(Password As String) As Org.BouncyCastle.X509.X509Certificate
        ' A 1024-bit RSA key pair whose certificate is signed by itself with SHA256WithRSA, issuer
        ' and subject both the company name.
        Dim Gen As New Org.BouncyCastle.Crypto.Generators.RsaKeyPairGenerator()
        Gen.Init(New Org.BouncyCastle.Crypto.KeyGenerationParameters(New Org.BouncyCastle.Security.SecureRandom(), 1024))
        Dim Keys = Gen.GenerateKeyPair()
        Dim CertGen As New Org.BouncyCastle.X509.X509V3CertificateGenerator()
        CertGen.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.One)
        CertGen.SetIssuerDN(New Org.BouncyCastle.Asn1.X509.X509Name("CN=Azienda Uno"))
        CertGen.SetSubjectDN(New Org.BouncyCastle.Asn1.X509.X509Name("CN=Azienda Uno"))
        ' Valid from a day back, so the certificate is already in force whatever the clock's time
        ' zone.
        CertGen.SetNotBefore(Date.UtcNow.AddDays(-1))
        CertGen.SetNotAfter(Date.UtcNow.AddYears(1))
        CertGen.SetPublicKey(Keys.Public)
        Dim Cert = CertGen.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WithRSA", Keys.Private))
        Dim Store = New Org.BouncyCastle.Pkcs.Pkcs12StoreBuilder().
            SetKeyAlgorithm(Org.BouncyCastle.Asn1.Pkcs.PkcsObjectIdentifiers.PbeWithShaAnd3KeyTripleDesCbc).
            SetCertAlgorithm(Org.BouncyCastle.Asn1.Pkcs.PkcsObjectIdentifiers.PbeWithShaAnd3KeyTripleDesCbc).Build()
        ' Stored under alias firma with a one-certificate chain, then saved as firma.p12 in the
        ' company folder, which FileKs names in the next test; the certificate is returned for
        ' checking the signature.
        Store.SetKeyEntry("firma", New Org.BouncyCastle.Pkcs.AsymmetricKeyEntry(Keys.Private), {New Org.BouncyCastle.Pkcs.X509CertificateEntry(Cert)})
        Using Stream As FileStream = File.Create(Path.Combine(m_Dir, "firma.p12"))
            Store.Save(Stream, Password.ToCharArray(), New Org.BouncyCastle.Security.SecureRandom())
        End Using
        Return Cert
    End Function

    <Fact>
    Public Sub TxSyncSignsAutomaticallyAndZipsBeforeSending()
        Dim Cert = KeyFile("segreta")
        ' FileKs and PasswordKs give the key file and its password, and ZipFileTx = 1 turns on
        ' zipping; the two rows with TpFirma 'A' are the ones the service signs itself.
        m_Sql.Execute("AZ1", "UPDATE ParamFat SET FileKs = '" & Path.Combine(m_Dir, "firma.p12") & "', PasswordKs = 'segreta', ZipFileTx = 1;" &
            "INSERT INTO FattureTx (YFat, DFat, NomeFlusso, TpFirma, Stato) VALUES ('20', 20260311, 'IT01234567890_00020', 'A', 3), ('21', 20260311, 'IT01234567890_00021', 'A', 3)")
        Dim Xml As String = Fattura("01234567890", "09876543210", "20", "2026-03-11")
        File.WriteAllText(Path.Combine(Dir("DaFirmare"), "IT01234567890_00020.xml"), Xml)
        File.WriteAllText(Path.Combine(Dir("DaFirmare"), "IT01234567890_00021.xml"), Fattura("01234567890", "09876543210", "21", "2026-03-11"))

        Call New GoPlusServiceFatSdi(m_Azienda, m_Dir, False, Nothing).FatSdiTxSync()

        ' Ordered by FatturaId, so row 0 is the first inserted flow.
        Dim Tx As DataTable = m_Sql.Query("AZ1", "SELECT * FROM FattureTx ORDER BY FatturaId")
        Assert.Equal(CShort(GoPlusServiceFatSdi.eFatSdiStatoTx.TrasmessaAE), CShort(Tx.Rows(0)("Stato")))
        ' Worked result: both flows go into one archive named after the first,
        ' IT01234567890_00020.zip. The second row points to the first through FatturaIdZip and
        ' gets Trasmessa, while only the first gets TrasmessaAE.
        Assert.Equal("IT01234567890_00020.zip", Tx.Rows(0)("NomeFile"))
        Assert.Equal(CInt(Tx.Rows(0)("FatturaId")), CInt(Tx.Rows(1)("FatturaIdZip")))
        Assert.Equal(CShort(GoPlusServiceFatSdi.eFatSdiStatoTx.Trasmessa), CShort(Tx.Rows(1)("Stato")))
        Assert.True(File.Exists(Path.Combine(m_Dir, "Tx", "2026", "03", "IT01234567890_00020.zip")))
        Using Zip As New Compression.ZipArchive(File.OpenRead(Path.Combine(m_SdiDir, "tx", "1_IT01234567890_00020.zip")))
            ' Each entry is the flow's XML name plus .p7m, in flow order.
            Assert.Equal({"IT01234567890_00020.xml.p7m", "IT01234567890_00021.xml.p7m"}, Zip.Entries.Select(Function(e) e.Name).ToArray())
            Using P7m As New MemoryStream()
                Zip.Entries(0).Open().CopyTo(P7m)
                ' The .p7m holds CMS signed data with the content inside. Its single signer must
                ' verify with the key file's certificate, and the content must equal the archived
                ' XML byte for byte.
                Dim Signed As New Org.BouncyCastle.Cms.CmsSignedData(P7m.ToArray())
                Dim Signer = Signed.GetSignerInfos().GetSigners().Cast(Of Org.BouncyCastle.Cms.SignerInformation)().Single()
                Assert.True(Signer.Verify(Cert))
                Dim Content As New MemoryStream()
                Signed.SignedContent.Write(Content)
                Assert.Equal(File.ReadAllBytes(Path.Combine(m_Dir, "Tx", "2026", "03", "IT01234567890_00020.xml")), Content.ToArray())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TxSyncImportsInvoicesFromTheImportFolderAndSendsThemNextTime()
        ' PathImportTx turns on import, from that folder, of invoices to send.
        m_Sql.Execute("AZ1", "UPDATE ParamFat SET PathImportTx = '" & Dir("ImportTx") & "'")
        File.WriteAllText(Path.Combine(Dir("ImportTx"), "esterna.xml"), Fattura("01234567890", "09876543210", "40", "2026-03-13"))
        ' A file that is not an invoice: the service does not store it but does remove it, as the
        ' empty-folder check shows.
        File.WriteAllText(Path.Combine(Dir("ImportTx"), "note.txt"), "non una fattura")
        Dim FatSdi As New GoPlusServiceFatSdi(m_Azienda, m_Dir, False, Nothing)

        FatSdi.FatSdiTxSync()
        ' Read between the two passes: the first pass imports and the second sends.
        Dim Imported As DataRow = Row("AZ1", "SELECT * FROM FattureTx")
        FatSdi.FatSdiTxSync()

        ' The name is built from IT plus the company VAT code and a five-digit counter starting at
        ' 00001, not from the source name esterna.xml; RagSoc comes from the buyer's
        ' Denominazione.
        Assert.Equal("IT01234567890_00001", Imported("NomeFlusso"))
        Assert.Equal("IT01234567890_00001.xml", Imported("NomeFile"))
        Assert.Equal("Cliente", Imported("RagSoc"))
        Assert.Empty(Directory.GetFiles(Path.Combine(m_Dir, "ImportTx")))
        Assert.Equal(CShort(GoPlusServiceFatSdi.eFatSdiStatoTx.TrasmessaAE), CShort(Row("AZ1", "SELECT Stato FROM FattureTx")(0)))
        Assert.True(File.Exists(Path.Combine(m_SdiDir, "tx", "1_IT01234567890_00001.xml")))
        ' Single over both passes: the import report is the only mail.
        Assert.Contains("Subject: Report esiti importazione fatture da trasmettere - Azienda Uno", m_Smtp.Messages().Single())
    End Sub

    <Fact>
    Public Sub TxSyncImportsReceivedInvoicesForTheCompanyOnly()
        ' PathImportRx turns on import of received invoices from that folder.
        m_Sql.Execute("AZ1", "UPDATE ParamFat SET PathImportRx = '" & Dir("ImportRx") & "'")
        File.WriteAllText(Path.Combine(Dir("ImportRx"), "IT11111111111_00009.xml"), Fattura("11111111111", "01234567890", "C-3", "2026-03-14"))
        ' Same supplier, but buyer 05555555555 is not the company: the file is removed from the
        ' folder but not stored.
        File.WriteAllText(Path.Combine(Dir("ImportRx"), "altra.xml"), Fattura("11111111111", "05555555555", "C-4", "2026-03-14"))

        Call New GoPlusServiceFatSdi(m_Azienda, m_Dir, False, Nothing).FatSdiTxSync()

        Dim Rx As DataTable = m_Sql.Query("AZ1", "SELECT * FROM FattureRx")
        ' Only C-3 is stored, its number taken from Numero; the file is archived under its own
        ' name in Rx by year and month.
        Assert.Equal({"C-3"}, Rx.Rows.Cast(Of DataRow).Select(Function(r) r("YFat").ToString()).ToArray())
        Assert.Equal(122D, CDec(Rx.Rows(0)("TotFattura")))
        Assert.True(File.Exists(Path.Combine(m_Dir, "Rx", "2026", "03", "IT11111111111_00009.xml")))
        Assert.Empty(Directory.GetFiles(Path.Combine(m_Dir, "ImportRx")))
        Assert.Contains("Subject: Report esiti importazione fatture ricevute - Azienda Uno", m_Smtp.Messages().Single())
    End Sub

    <Fact>
    Public Sub ImportGoesOnPastAnUnreadableFileAndAnArchiveDeliveredAgain()
        m_Sql.Execute("AZ1", "UPDATE ParamFat SET PathImportRx = '" & Dir("ImportRx") & "', PathImportTx = '" & Dir("ImportTx") & "'")
        ' The same invoice goes in both loose and inside pacco.zip, so the archive delivers it a
        ' second time.
        Dim Ricevuta As String = Fattura("11111111111", "01234567890", "C-5", "2026-03-14")
        File.WriteAllText(Path.Combine(Dir("ImportRx"), "IT11111111111_00010.xml"), Ricevuta)
        ' Zip written on disk; disposing the archive writes its central directory, so it must be
        ' closed before the service reads it.
        Using Zip As New Compression.ZipArchive(File.Create(Path.Combine(Dir("ImportRx"), "pacco.zip")), Compression.ZipArchiveMode.Create)
            Using Entry As New StreamWriter(Zip.CreateEntry("IT11111111111_00010.xml").Open())
                Entry.Write(Ricevuta)
            End Using
        End Using
        File.WriteAllText(Path.Combine(Dir("ImportTx"), "esterna.xml"), Fattura("01234567890", "09876543210", "41", "2026-03-13"))
        For Each Folder As String In {"ImportRx", "ImportTx"}
            ' The first 200 characters of an invoice, cut mid-document, placed in both import
            ' folders.
            File.WriteAllText(Path.Combine(Dir(Folder), "interrotta.xml"), Ricevuta.Substring(0, 200))
        Next

        Call New GoPlusServiceFatSdi(m_Azienda, m_Dir, False, Nothing).FatSdiTxSync()

        ' Import carried on past the cut file: each folder's invoice was stored and both folders
        ' were emptied.
        Assert.Equal("C-5", Row("AZ1", "SELECT YFat FROM FattureRx")(0))
        Assert.Equal("41", Row("AZ1", "SELECT YFat FROM FattureTx")(0))
        Assert.Empty(Directory.GetFiles(Path.Combine(m_Dir, "ImportRx")))
        Assert.Empty(Directory.GetFiles(Path.Combine(m_Dir, "ImportTx")))
        ' DecodedMessages undoes the base64 body; each import report names the discarded file, one
        ' report per folder.
        Assert.Equal(2, m_Smtp.DecodedMessages().Where(Function(m) m.Contains("Il file interrotta.xml e' stato scartato per errore")).Count())
    End Sub

    <Fact>
    Public Sub EachInvoiceOfAReceivedFileKeepsOnlyItsOwnAttachments()
        ' Builds an Allegati block holding one attachment named Nome, whose content is the ASCII
        ' bytes of that name; the block starts with the </DatiGenerali> tag it replaces.
        Dim Allegato As Func(Of String, String) = Function(Nome) "</DatiGenerali><Allegati><NomeAttachment>" & Nome & "</NomeAttachment><Attachment>" & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(Nome)) & "</Attachment></Allegati>"
        Dim Uno As String = Fattura("11111111111", "01234567890", "A-1", "2026-03-09")
        ' Corpo is the body element alone: from <FatturaElettronicaBody> to the end, without the
        ' closing root tag.
        Dim Corpo As String = Uno.Substring(Uno.IndexOf("<FatturaElettronicaBody>")).Replace("</p:FatturaElettronica>", "")
        ' Worked result: one file with two bodies, first A-1 with uno.txt, then a copy numbered
        ' A-2 with due.txt, then the closing root tag.
        Dim Xml As String = Uno.Replace("</DatiGenerali>", Allegato("uno.txt")).Replace("</p:FatturaElettronica>", Corpo.Replace("A-1", "A-2").Replace("</DatiGenerali>", Allegato("due.txt")) & "</p:FatturaElettronica>")
        Directory.CreateDirectory(Path.Combine(m_SdiDir, "rx"))
        File.WriteAllText(Path.Combine(m_SdiDir, "rx", "IT11111111111_00004.xml"), Xml)

        ' GetFattureRxV10 is called directly with the company VAT code, without the rest of
        ' RxSync.
        Call New GoPlusServiceFatSdi(m_Azienda, m_Dir, False, Nothing).GetFattureRxV10("01234567890")

        ' Each invoice row carries only its own attachment: A-1 with uno.txt, A-2 with due.txt.
        Assert.Equal({"A-1 uno.txt", "A-2 due.txt"}, m_Sql.Query("AZ1", "SELECT r.YFat || ' ' || a.NomeAll FROM FattureRxAll a JOIN FattureRx r ON r.FatturaId = a.FatturaId ORDER BY r.YFat").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub RxSyncTakesTheReceivedInvoiceAndItsDeadlineNoticeAndMailsThem()
        Directory.CreateDirectory(Path.Combine(m_SdiDir, "rx"))
        File.WriteAllText(Path.Combine(m_SdiDir, "rx", "IT11111111111_00001.xml"), Fattura("11111111111", "01234567890", "A-7", "2026-03-05"))
        ' Buyer 09999999999 is not the company, so only the first file becomes a row.
        File.WriteAllText(Path.Combine(m_SdiDir, "rx", "IT22222222222_00001.xml"), Fattura("22222222222", "09999999999", "B-1", "2026-03-06"))
        Dim FatSdi As New GoPlusServiceFatSdi(m_Azienda, m_Dir, False, Nothing)

        FatSdi.FatSdiRxSync()
        ' A second pass stores nothing new: still one row and two mails in all.
        FatSdi.FatSdiRxSync()

        Dim Rx As DataTable = m_Sql.Query("AZ1", "SELECT * FROM FattureRx")
        Assert.Equal(1, Rx.Rows.Count)
        Assert.Equal("A-7", Rx.Rows(0)("YFat"))
        Assert.Equal(20260305, CInt(Rx.Rows(0)("DFat")))
        Assert.Equal("Fornitore 11111111111", Rx.Rows(0)("RagSoc"))
        Assert.Equal("Milano", Rx.Rows(0)("Citta"))
        Assert.True(File.Exists(Path.Combine(m_Dir, "Rx", "2026", "03", "IT11111111111_00001.xml")))
        ' Besides the invoice, a _DT_001 file is archived beside it, and one FattureRxNdt row is
        ' marked as mailed.
        Assert.True(File.Exists(Path.Combine(m_Dir, "Rx", "2026", "03", "IT11111111111_00001_DT_001.xml")))
        Assert.Equal(1, m_Sql.Query("AZ1", "SELECT * FROM FattureRxNdt WHERE MailMsg = 1").Rows.Count)
        ' Subject line of each raw mail, split on LF and trimmed of the trailing CR.
        Dim Subjects = m_Smtp.Messages().Select(Function(m) m.Split(Chr(10)).First(Function(l) l.StartsWith("Subject:")).Trim()).ToList()
        Assert.Equal(2, Subjects.Count)
        Assert.Contains("Subject: Report delle fatture ricevute dal Sistema di Interscambio - Azienda Uno", Subjects)
    End Sub

    <Fact>
    Public Sub AnswerToAReceivedInvoiceIsSentThenItsOutcomeTaken()
        Directory.CreateDirectory(Path.Combine(m_SdiDir, "rx"))
        File.WriteAllText(Path.Combine(m_SdiDir, "rx", "IT11111111111_00003.xml"), Fattura("11111111111", "01234567890", "A-9", "2026-03-08"))
        Dim FatSdi As New GoPlusServiceFatSdi(m_Azienda, m_Dir, False, Nothing)
        FatSdi.FatSdiRxSync()
        ' Setting Risposta gives the received invoice an answer to send on the next pass.
        m_Sql.Execute("AZ1", "UPDATE FattureRx SET Risposta = 'EC01'")

        ' Pass two sends the answer (Stato becomes 1); pass three fetches its outcome (Stato 2,
        ' Esito ES01).
        FatSdi.FatSdiRxSync()
        Dim Stato1 As Short = CShort(Row("AZ1", "SELECT Stato FROM FattureRx")(0))
        FatSdi.FatSdiRxSync()

        Dim Rx As DataRow = Row("AZ1", "SELECT * FROM FattureRx")
        Assert.Equal(1S, Stato1)
        Assert.Equal(2S, CShort(Rx("Stato")))
        Assert.Equal("ES01", Rx("Esito"))
    End Sub

    <Fact>
    Public Sub PdfNotPrintedIsRetriedTwiceThenGivenUp()
        ' A row at Stato 2 with GeneraPdf 1 and no PDF file in any folder.
        m_Sql.Execute("AZ1", "INSERT INTO FattureTx (YFat, DFat, NomeFlusso, TpFirma, GeneraPdf, Stato) VALUES ('30', 20260312, 'IT01234567890_00030', 'N', 1, 2)")
        Dim FatSdi As New GoPlusServiceFatSdi(m_Azienda, m_Dir, False, Nothing)
        Dim Stati As New List(Of String)
        For i As Integer = 1 To 4
            ' No pass finds a PDF; whenever the row is back at DaGenerarePdf, the test sets it to
            ' 2 again, as a print run that produced nothing would.
            FatSdi.ConvalidaFatturePdfTx()
            Dim Tx As DataRow = Row("AZ1", "SELECT Stato, NEventoNext, GeneraPdf FROM FattureTx")
            ' Recorded as Stato/NEventoNext/GeneraPdf: NEventoNext counts the failed checks 1, 2,
            ' 3, and the fourth check clears both it and GeneraPdf.
            Stati.Add(Tx("Stato").ToString() & "/" & Tx("NEventoNext").ToString() & "/" & Tx("GeneraPdf").ToString())
            If CShort(Tx("Stato")) = GoPlusServiceFatSdi.eFatSdiStatoTx.DaGenerarePdf Then m_Sql.Execute("AZ1", "UPDATE FattureTx SET Stato = 2")
        Next

        ' Not printed: back to printing (1) three times, then sent without a PDF (4, ready).
        Assert.Equal({"1/1/1", "1/2/1", "1/3/1", "4/0/0"}, Stati)
        ' A single log row with the Pdf error code for the whole sequence.
        Assert.Equal(1, m_Sql.Query("AZ1", "SELECT * FROM FattureLog WHERE CodErrore = " & CInt(GoPlusServiceFatSdi.eFatSdiCodErrore.Pdf)).Rows.Count)
    End Sub

    <Fact>
    Public Sub ReceivedZipAttachmentsAreSavedInsideTheInvoiceFolder()
        Dim Zip As New MemoryStream()
        ' leaveOpen True keeps the MemoryStream usable after the archive is disposed, which is
        ' when its central directory is written.
        Using Archive As New Compression.ZipArchive(Zip, Compression.ZipArchiveMode.Create, True)
            ' The second entry name climbs two folders up.
            For Each Name As String In {"ordine.pdf", "../../fuori.txt"}
                Using Entry As New StreamWriter(Archive.CreateEntry(Name).Open())
                    Entry.Write("contenuto " & Name)
                End Using
            Next
        End Using
        ' The zip travels base64-encoded as documenti.zip inside an Allegati block.
        Dim Xml As String = Fattura("11111111111", "01234567890", "A-8", "2026-03-07").Replace("</DatiGenerali>",
            "</DatiGenerali><Allegati><NomeAttachment>documenti.zip</NomeAttachment><Attachment>" & Convert.ToBase64String(Zip.ToArray()) & "</Attachment></Allegati>")
        Directory.CreateDirectory(Path.Combine(m_SdiDir, "rx"))
        File.WriteAllText(Path.Combine(m_SdiDir, "rx", "IT11111111111_00002.xml"), Xml)

        Call New GoPlusServiceFatSdi(m_Azienda, m_Dir, False, Nothing).GetFattureRxV10("01234567890")

        Dim Folder As String = Path.Combine(m_Dir, "Rx", "2026", "03")
        ' Entries are saved under the invoice's file stem, an underscore and the entry name.
        Assert.Equal("contenuto ordine.pdf", File.ReadAllText(Path.Combine(Folder, "IT11111111111_00002_ordine.pdf")))
        ' An entry naming parent folders is saved under its bare name, inside the folder.
        Assert.Equal("contenuto ../../fuori.txt", File.ReadAllText(Path.Combine(Folder, "IT11111111111_00002_fuori.txt")))
        ' No file named fuori.txt in the folder that holds m_Dir.
        Assert.Empty(Directory.GetFiles(Path.GetDirectoryName(m_Dir), "fuori.txt", SearchOption.TopDirectoryOnly))
        ' FattureRxAll lists the two extracted files in archive order, and not documenti.zip
        ' itself.
        Assert.Equal({"IT11111111111_00002_ordine.pdf", "IT11111111111_00002_fuori.txt"}, m_Sql.Query("AZ1", "SELECT NomeFile FROM FattureRxAll").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub DebugMailsYesterdaysErrors()
        ' Yesterday as an integer yyyyMMdd, the form DLog holds.
        Dim Ieri As Integer = CInt(Date.Now.AddDays(-1).ToString("yyyyMMdd"))
        ' TLog holds the time as hhmmss: 93000 is 9:30:00, which appears in the mail with a
        ' leading space and a following "<". Only the CodErrore 5 row is an error; the CodErrore 0
        ' row must not appear.
        m_Sql.Execute("AZ1", "INSERT INTO FattureLog (TpLog, FatturaId, CodErrore, DLog, TLog, DesLog) VALUES " &
                      "('T', 1, 5, " & Ieri & ", 93000, 'Errore nella trasmissione del file X.xml al SdI'), ('T', 1, 0, " & Ieri & ", 101600, 'Messaggio')")
        Dim FatSdi As New GoPlusServiceFatSdi(m_Azienda, m_Dir, False, Nothing)

        ' FatSdiDebug mails the previous day's error rows to a debug address, with a subject
        ' naming the company.
        FatSdi.FatSdiDebug()

        Dim Mail As String = m_Smtp.DecodedMessages().Single()
        Assert.Contains("To: debug@mailreport.example", Mail)
        Assert.Contains("Subject: Report errori FatSdi - Azienda Uno", Mail)
        Assert.Contains("Errore nella trasmissione del file X.xml al SdI", Mail)
        Assert.Contains(" 9:30:00<", Mail)
        Assert.DoesNotContain("Messaggio", Mail)
    End Sub

    ''' <summary>
    ''' Stops the SdI process, then the sink and the database server, so each test's processes end
    ''' with the test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StopProcess(m_Sdi)
        m_Smtp.Dispose()
        m_Sql.Dispose()
    End Sub
End Class
