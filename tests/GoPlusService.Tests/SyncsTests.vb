' 012 GoPlusService, syncs: each job Sub run for one company as the dispatch runs it
' (EseguiServizi), against the SQL Server, SMTP, SdI, ReWiDe and customs stand-ins.
Imports System.IO
Imports System.Reflection
Imports GoMailReport

''' <summary>
''' xUnit builds a new instance for every test and calls Dispose after it, so each test gets its own
''' database, mail sink, service object, temporary folder and server list, and nothing seeded in one
''' test is seen by another.
''' </summary>
Public Class SyncsTests
    Implements IDisposable

    ''' <summary>
    ''' Name of the company database: company tables are written and queried here, while "Plus"
    ''' holds the company registry rows.
    ''' </summary>
    Private Const Db As String = "Ditta"
    Private ReadOnly m_Sql As New SqlStandIn()
    Private ReadOnly m_Smtp As New SmtpSink()
    ''' <summary>
    ''' Jobs are private instance Subs of this object, reached through RunJob and SetField by
    ''' reflection, so no OnStart or registry read happens.
    ''' </summary>
    Private ReadOnly m_Service As New Global.GoPlusService.GoPlusService()
    ''' <summary>
    ''' Serves both as the programs folder given to the service and as the company folder in
    ''' m_Azienda; SeedFatSdi creates its e-invoicing subfolders under it.
    ''' </summary>
    Private ReadOnly m_Dir As String = NewTempDir()
    Private ReadOnly m_Azienda As GoAzienda
    ''' <summary>
    ''' Number of event-log messages present before this test, so Logged returns only what this
    ''' test's jobs wrote.
    ''' </summary>
    Private ReadOnly m_LogStart As Integer
    ''' <summary>
    ''' Every server started by StartSdi, StartReWiDe or StartDogane is added here so Dispose can
    ''' stop it.
    ''' </summary>
    Private ReadOnly m_Servers As New List(Of Process)

    Public Sub New()
        ' As the service runs from its folder: GoPlusPrintApp.exe is found beside it.
        Environment.CurrentDirectory = Path.GetDirectoryName(GetType(Global.GoPlusService.GoPlusService).Assembly.Location)
        ' Taken before any job runs; taken later, messages from this test's own runs would be
        ' skipped by Logged.
        m_LogStart = EventLogMessages().Count
        ' What OnStart reads from the registry.
        SetField("m_ConnectionString", m_Sql.ConnectionString)
        SetField("m_DirProgrammi", m_Dir)
        SetField("m_Debug", True)
        ' The company passed to every job mirrors the Aziende row inserted next, with the same
        ' code and database name Db.
        m_Azienda = New GoAzienda("01", "Ditta Spa", "IT", "01234567890", "01234567890", Db, m_Dir, m_Sql.ConnectionString, 900, True)
        m_Sql.Execute("Plus", "INSERT INTO Aziende (Azienda, RagSoc, Iso, PartitaIva, CodFiscale, NomeDb, GoPlusService) VALUES ('01', 'Ditta Spa', 'IT', '01234567890', '01234567890', '" & Db & "', 1)")
        ' SMTP user SRV points at the sink on loopback, at its own port, with empty credentials
        ' and SSL off; every settings row seeded below names SRV as its mail account.
        m_Sql.Execute("Plus", "INSERT INTO SmtpUsers (SmtpUser, MailServer, MailFrom, MailUser, MailPassword, MailPort, MailSsl, MailImpSsl, MailProtocol) VALUES ('SRV', '127.0.0.1', 'servizio@ditta.example', '', '', " & m_Smtp.Port & ", 0, 0, '')")
        ' Links the company's mails to the SRV account.
        m_Sql.Execute(Db, "INSERT INTO ParamGen (MailSmtpUser) VALUES ('SRV')")
    End Sub

    <Fact>
    Public Sub EdiFileBecomesAConfirmedOrderMailedAndMovedToProcessed()
        Dim Folder As String = NewTempDir()
        ' Customer 7 carries the two codes written into the BGM record at offsets 3 and 38,
        ' recipient 2 carries the codes written into the NAD record at offsets 3 and 20, and the
        ' item's EAN is the code written into the LIN record at offset 9.
        m_Sql.Execute(Db, "INSERT INTO ParamEdi (PathFilesOcl, MailToOcl, MailObjOcl) VALUES ('" & Folder & "', 'ordini@ditta.example', 'Ordine EDI');" &
                      "INSERT INTO CliFor (TpConto, JConto, RagSoc, Citta, IdEdi1, IdEdi2) VALUES ('C', 7, 'Market Srl', 'Roma', '8012345000009', '14');" &
                      "INSERT INTO Recapiti (TpConto, JConto, JRecapito, RagSoc, Citta, CodEdi, QCodEdi) VALUES ('C', 7, 2, 'Market PV Ostia', 'Ostia', '8012345000123', '14');" &
                      "INSERT INTO Articoli (CaId, Ca, DesArt, Um, CodEan, QtCartone, PzVendita) VALUES (5, 'VINO75', 'Vino rosso 0,75', 'PZ', '8001111222333', 6, 4.5)")
        File.WriteAllLines(Path.Combine(Folder, "ord1.txt"), {
            Rec("BGM", 158, 3, "8012345000009", 38, "14", 115, "PO-4711", 150, "20261214"),
            Rec("NAD", 23, 3, "8012345000123", 20, "14"),
            Rec("DTM", 11, 3, "20261220"),
            Rec("LIN", 244, 9, "8001111222333", 117, "CLI-VINO", 190, "000000000012", 202, "000", 205, "PCE", 208, "000000000004", 220, "500", 226, "PCE", 229, "000000000004", 241, "500")})
        ' The BGM code 9999999999999 matches no customer, so this file has to end in Discarded and
        ' produce the "not processed" mail instead of an order.
        File.WriteAllLines(Path.Combine(Folder, "ignoto.txt"), {Rec("BGM", 158, 3, "9999999999999", 38, "14", 115, "PO-1", 150, "20261214"), Rec("NAD", 23, 3, "1", 20, "14"), Rec("DTM", 11, 3, "20261220")})

        RunJob("WebEdiOrdiniClienti")

        ' Single also proves that the discarded file created no second order.
        Dim Order As DataRow = m_Sql.Query(Db, "SELECT * FROM DocTes WHERE TpDoc = 'OCL'").Rows.Cast(Of DataRow).Single()
        Assert.Equal({7, 2}, {CInt(Order("JConto")), CInt(Order("JRecapito"))})
        Assert.True(CBool(Order("Confermato")))
        Assert.Equal("PO-4711", Order("RifOrd"))
        Dim Line As DataRow = m_Sql.Query(Db, "SELECT * FROM DocRig WHERE DocId = " & Order("DocId")).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"VINO75", "CLI-VINO"}, {Line("Ca"), Line("CaExt")})
        ' 12 is the field "000000000012" written at offset 190 of the LIN record.
        Assert.Equal(12D, CDec(Line("Qt")))
        Assert.True(File.Exists(Path.Combine(Folder, "Processed", "ord1.txt")))
        Assert.True(File.Exists(Path.Combine(Folder, "Discarded", "ignoto.txt")))
        ' GetFiles lists only the top folder, so this checks that both files left it; the
        ' Processed and Discarded subfolders do not count.
        Assert.Empty(Directory.GetFiles(Folder))
        ' Two mails are expected: the order confirmation and the report for the discarded file.
        Dim Mails As List(Of String) = WaitMails(2)
        Assert.Contains(Mails, Function(M) M.Contains("Market Srl") AndAlso M.Contains("VINO75") AndAlso M.Contains("PREZZO DIVERSO") = False)
        Assert.Contains(Mails, Function(M) M.Contains("ORDINE CLIENTE NON PROCESSATO") AndAlso M.Contains("9999999999999"))
    End Sub

    <Fact>
    Public Sub EdiFileEndingWithABlankLineIsImportedAndMoved()
        Dim Folder As String = NewTempDir()
        m_Sql.Execute(Db, "INSERT INTO ParamEdi (PathFilesOcl, MailToOcl, MailObjOcl) VALUES ('" & Folder & "', 'ordini@ditta.example', 'Ordine EDI');" &
                      "INSERT INTO CliFor (TpConto, JConto, RagSoc, Citta, IdEdi1, IdEdi2) VALUES ('C', 7, 'Market Srl', 'Roma', '8012345000009', '14');" &
                      "INSERT INTO Recapiti (TpConto, JConto, JRecapito, RagSoc, Citta, CodEdi, QCodEdi) VALUES ('C', 7, 2, 'Market PV Ostia', 'Ostia', '8012345000123', '14')")
        ' The last element "" makes the file end with an empty line; there is no LIN record, so
        ' only the header has to be imported.
        File.WriteAllLines(Path.Combine(Folder, "ord1.txt"), {Rec("BGM", 158, 3, "8012345000009", 38, "14", 115, "PO-4711", 150, "20261214"), Rec("NAD", 23, 3, "8012345000123", 20, "14"), Rec("DTM", 11, 3, "20261220"), ""})

        RunJob("WebEdiOrdiniClienti")

        Assert.Single(m_Sql.Query(Db, "SELECT * FROM DocTes WHERE TpDoc = 'OCL'").Rows)
        Assert.True(File.Exists(Path.Combine(Folder, "Processed", "ord1.txt")))
        Assert.Empty(Directory.GetFiles(Folder))
    End Sub

    <Fact>
    Public Sub QueuedDocumentIsPrintedToItsPdfMailedAndDequeued()
        Dim Pdfs As String = NewTempDir()
        ' Document 40 has year 2026, sequence F and number 123; queue row 41 carries Errore = 1
        ' and has no DocTes row, yet it has to leave the queue too and log no error.
        m_Sql.Execute(Db, "INSERT INTO ParamSbp (UtentePdf, PrinterPdf, PathDocPdf) VALUES ('ADM', 'PDF', '" & Pdfs & "');" &
                      "INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc) VALUES (40, 'FVE', 2026, 'F', 123);" &
                      "INSERT INTO DocSbp (DocId, TpDoc, StDocAuto, FileFrs, PrefFile, MailTo, MailObj, MailMsg) VALUES (40, 'FVE', 0, 'FATTURA', 'FT', 'cliente@cliente.example', 'La sua fattura', 'In allegato');" &
                      "INSERT INTO DocSbp (DocId, TpDoc, Errore) VALUES (41, 'FVE', 1)")

        RunJob("StampaDocumentiBackGround")

        Assert.Empty(Logged().Where(Function(M) M.Contains("Errore")))
        ' The path is PathDocPdf\Anno\JSeqDoc\ plus PrefFile, year, sequence and the number padded
        ' to nine digits: "FT" + "2026" + "F" + "000000123" gives FT2026F000000123.pdf.
        Dim Pdf As String = Path.Combine(Pdfs, "2026", "F", "FT2026F000000123.pdf")
        Assert.True(File.Exists(Pdf))
        ' A real PDF shows the print went through GoPlusPrintApp.exe, which is found because the
        ' constructor made the service folder current.
        Assert.StartsWith("%PDF", File.ReadAllText(Pdf))
        ' Both queue rows, including the one flagged with an error, are deleted.
        Assert.Empty(m_Sql.Query(Db, "SELECT * FROM DocSbp").Rows)
        Dim Mail As String = WaitMails(1).Single()
        Assert.Contains("Subject: La sua fattura", Mail)
        Assert.Contains("FT2026F000000123.pdf", Mail)
    End Sub

    <Fact>
    Public Sub DueWmsJobsRunTheirProceduresAndMailTheOutcome()
        ' Windows are hhmmss integers. The first three jobs run from 000000 to 235959 and have
        ' DLastExec 0, so they are due now. IMPUBI's window is the single second 235959. CHKGIA
        ' has an empty sender.
        m_Sql.Execute(Db, "INSERT INTO ModulaWmsJobs (TpJob, TExecIni, TExecFin, DLastExec, MailFrom, MailTo, MailObj, MailMsg) VALUES " &
                      "('EXPART', 0, 235959, 0, 'wms@ditta.example', 'magazzino@ditta.example', 'Export articoli', 'Esito: [PROCERR]')," &
                      "('IMPMOV', 0, 235959, 0, 'wms@ditta.example', 'magazzino@ditta.example', 'Import movimenti', 'Esito: [PROCERR]')," &
                      "('CHKGIA', 0, 235959, 0, '', 'magazzino@ditta.example', 'Giacenze [DATA]', 'Differenze')," &
                      "('IMPUBI', 235959, 235959, 0, 'wms@ditta.example', 'magazzino@ditta.example', 'Import ubicazioni', 'Esito: [PROCERR]');" &
                      "INSERT INTO Articoli (CaId, Ca, DesArt, Um) VALUES (5, 'VINO75', 'Vino rosso', 'PZ');" &
                      "INSERT INTO ModulaImpMovimenti (Ca, Qt) VALUES ('VINO75', 10);" &
                      "INSERT INTO ModulaGiacenze (Ca, QtWms) VALUES ('VINO75', 12)")

        RunJob("ModulaWmsJobs")

        Assert.Empty(Logged().Where(Function(M) M.Contains("Errore")))
        ' EXPART copies the item into the export table.
        Assert.Equal("VINO75", m_Sql.Query(Db, "SELECT Ca FROM ModulaExpArticoli").Rows(0)(0))
        ' IMPMOV turns the queued movement of 10 into stock on depot WMS.
        Assert.Equal(10D, CDec(m_Sql.Query(Db, "SELECT QtEsi FROM Esistenze WHERE JDep = 'WMS'").Rows(0)(0)))
        Dim Mails As List(Of String) = WaitMails(3)
        Assert.Contains(Mails, Function(M) M.Contains("Subject: Export articoli") AndAlso M.Contains("PROCEDURA TERMINATA REGOLARMENTE"))
        Assert.Contains(Mails, Function(M) M.Contains("Subject: Import movimenti"))
        ' Only the "Giacenze" prefix is checked, so how [DATA] is filled in is not pinned down;
        ' the body must name the item whose WMS quantity is 12.
        Assert.Contains(Mails, Function(M) M.Contains("Subject: Giacenze") AndAlso M.Contains("VINO75"))
        ' Outside its window (IMPUBI) a job does not run; a job runs once a day.
        Assert.DoesNotContain(Mails, Function(M) M.Contains("Import ubicazioni"))
        ' A second run on the same day must send nothing new.
        RunJob("ModulaWmsJobs")
        ' WaitMails is not used here because it would wait for a count that must never be reached;
        ' one second gives any stray mail time to arrive.
        Threading.Thread.Sleep(1000)
        ' Still three, so each job that ran recorded its run for today and was not repeated.
        Assert.Equal(3, m_Smtp.Messages().Count)
    End Sub

    <Fact>
    Public Sub DaaXmlBecomesHeaderAndRowsMailedAndDeleted()
        Dim Folder As String = NewTempDir()
        ' The window runs from 1 to 235959 with a 60 interval; customer 9's VAT number is the one
        ' in PIVADestinatario.
        m_Sql.Execute(Db, "INSERT INTO ParamAcc (PathImpDaa, MailSmtpImpDaa, MailToImpDaa, TSyncIniImpDaa, TSyncFinImpDaa, TSyncIntImpDaa) VALUES ('" & Folder & "', 'SRV', 'accise@ditta.example', 1, 235959, 60);" &
                      "INSERT INTO CliFor (TpConto, JConto, RagSoc, PartitaIva) VALUES ('C', 9, 'Enoteca Spa', '09876543210')")
        File.WriteAllText(Path.Combine(Folder, "daa1.xml"), "<DAA><PIVADestinatario>09876543210</PIVADestinatario><PIVAVettore>11122233344</PIVAVettore>" &
            "<NumeroFattura>F-88</NumeroFattura><DataFattura>12/12/2026</DataFattura><DataPartenza>13/12/2026</DataPartenza><OraPartenza>08:30</OraPartenza>" &
            "<TargaTrasportatore>AB123CD</TargaTrasportatore><DettagliDAA><Riga><CodiceArticolo>VINO75</CodiceArticolo><CodiceProdotto>B000</CodiceProdotto>" &
            "<DescrizioneCommerciale>Vino rosso</DescrizioneCommerciale><Gradazione>13.5</Gradazione><NumeroColli>10</NumeroColli><PezziCollo>6</PezziCollo>" &
            "<NumeroConfezioni>60</NumeroConfezioni><VolumeConfezioni>0.75</VolumeConfezioni><TotaleLitri>45</TotaleLitri></Riga></DettagliDAA></DAA>")

        RunJob("ImportDaaSync")

        Dim Header As DataRow = m_Sql.Query(Db, "SELECT * FROM DaaTes").Rows.Cast(Of DataRow).Single()
        ' DataFattura 12/12/2026 becomes 20261212, and OraPartenza 08:30 becomes 83000 in hhmmss
        ' form.
        Assert.Equal({9, 20261212, 83000}, {CInt(Header("JConto")), CInt(Header("DFat")), CInt(Header("OraSpedizione"))})
        Dim Line As DataRow = m_Sql.Query(Db, "SELECT * FROM DaaRig").Rows.Cast(Of DataRow).Single()
        ' The text "13.5" must come out as 13.5 under the test machine's culture.
        Assert.Equal(13.5D, CDec(Line("Gradazione")))
        Assert.Equal(45D, CDec(Line("QtLitri")))
        ' An imported file is deleted from the folder, not moved.
        Assert.False(File.Exists(Path.Combine(Folder, "daa1.xml")))
        Assert.Contains("Subject: Importazione DAA: 2026/DAA/1 - Ditta Spa", WaitMails(1).Single())
    End Sub

    <Fact>
    Public Sub DaaFileNotYetWhollyWrittenWaitsAndTheOthersAreImported()
        Dim Folder As String = NewTempDir()
        m_Sql.Execute(Db, "INSERT INTO ParamAcc (PathImpDaa, MailSmtpImpDaa, MailToImpDaa, TSyncIniImpDaa, TSyncFinImpDaa, TSyncIntImpDaa) VALUES ('" & Folder & "', 'SRV', 'accise@ditta.example', 1, 235959, 60);" &
                      "INSERT INTO CliFor (TpConto, JConto, RagSoc, PartitaIva) VALUES ('C', 9, 'Enoteca Spa', '09876543210')")
        ' daa0.xml is cut off mid-element, like a file still being written.
        File.WriteAllText(Path.Combine(Folder, "daa0.xml"), "<DAA><PIVADestinatario>0987")
        File.WriteAllText(Path.Combine(Folder, "daa1.xml"), "<DAA><PIVADestinatario>09876543210</PIVADestinatario><NumeroFattura>F-89</NumeroFattura><DataFattura>14/12/2026</DataFattura></DAA>")

        RunJob("ImportDaaSync")

        ' Only the complete file is imported; the broken one adds no header row.
        Assert.Equal("F-89", m_Sql.Query(Db, "SELECT YFat FROM DaaTes").Rows.Cast(Of DataRow).Single()(0))
        Assert.False(File.Exists(Path.Combine(Folder, "daa1.xml")))
        ' The failed file stays in place so a later run can try it again.
        Assert.True(File.Exists(Path.Combine(Folder, "daa0.xml")))
        ' The failure is logged per file name and does not stop the loop over the other files.
        Assert.Contains(Logged(), Function(M) M.Contains("daa0.xml - Errore"))
    End Sub

    <Fact>
    Public Sub InsideItsWindowFatSdiSendsTheWaitingInvoiceToTheSdI()
        ' Must come before SeedFatSdi, which writes m_SdiUrl into ParamFat; in the reverse order
        ' the URL would still be Nothing.
        Dim Sdi As String = StartSdi()
        ' Sets TSyncIni 1 and TSyncFin 235959, a window covering the whole day.
        SeedFatSdi("1, 235959")

        RunJob("FatSdiSync")

        ' Sent (Tx), then its delivery receipt taken (Rx) in the same run.
        Assert.Equal(CShort(SoltaTro.GoPlusServiceFatSdi.eFatSdiStatoTx.Consegnata), CShort(m_Sql.Query(Db, "SELECT Stato FROM FattureTx").Rows(0)(0)))
        ' The server stores what it received in its tx folder as "1_" plus the flow name plus
        ' ".xml".
        Assert.True(File.Exists(Path.Combine(Sdi, "tx", "1_IT01234567890_00010.xml")))
        ' The log line carries the job name and the database name Db.
        Assert.Contains("FatSdiSync (Ditta) - OK", Logged())
    End Sub

    <Fact>
    Public Sub FatSdiOutsideItsWindowDoesNothing()
        Dim Sdi As String = StartSdi()
        ' Picks a window that excludes the current time: before noon the window is 120000–235959,
        ' otherwise it is 1–115959. At 09:30, for example, it starts at 12:00.
        SeedFatSdi(If(DateTime.Now.Hour < 12, "120000, 235959", "1, 115959"))

        RunJob("FatSdiSync")

        ' The invoice stays in state 4, as seeded.
        Assert.Equal(4, CInt(m_Sql.Query(Db, "SELECT Stato FROM FattureTx").Rows(0)(0)))
        ' The server never created its tx folder, so nothing was sent.
        Assert.False(Directory.Exists(Path.Combine(Sdi, "tx")))
    End Sub

    ''' <summary>The SdI stand-in (stubs/fatsdi) on a free port; returns its data folder.</summary>
    Private Function StartSdi() As String
        Dim Port As Integer = FreePort()
        Dim DataDir As String = NewTempDir()
        ' The script path and data folder are quoted so that paths containing spaces reach Python
        ' as single arguments.
        m_Servers.Add(StartListening(Python, """" & Path.Combine(RepoRoot(), "stubs", "fatsdi", "fatsdiweb.py") & """ " & Port & " """ & DataDir & """", Port))
        m_SdiUrl = "http://127.0.0.1:" & Port
        Return DataDir
    End Function
    ''' <summary>
    ''' Set only by StartSdi; SeedFatSdi reads it.
    ''' </summary>
    Private m_SdiUrl As String

    ''' <summary>The e-invoicing settings (time window Window, intervals 0) and one invoice ready to send.</summary>
    Private Sub SeedFatSdi(Window As String)
        Dim Folder = Function(Name As String) Directory.CreateDirectory(Path.Combine(m_Dir, Name)).FullName
        ' Window fills the TSyncIni and TSyncFin columns, and both intervals are 0. The invoice
        ' row (state 4) is linked to document 10, sequence FV/A with its FileFrs, and customer 1;
        ' its NomeFlusso matches the XML file written below.
        m_Sql.Execute(Db, "INSERT INTO ParamFat (ConnettoreTx, ConnettoreRx, CodTrasmittente, UrlSync, PathTx, PathRx, PathDaFirmare, PathFirmate, " &
            "UtentePdf, PrinterPdf, SmtpUserMsg, SmtpUserCli, MailToMsgTx, MailToMsgRx, TSyncIni, TSyncFin, TSyncTxInt, TSyncRxInt) VALUES ('W', 'W', '01234567890', " &
            "'" & m_SdiUrl & "', '" & Folder("Tx") & "', '" & Folder("Rx") & "', '" & Folder("DaFirmare") & "', '" & Folder("Firmate") & "', " &
            "'ADM', 'PDF', 'SRV', 'SRV', 'ufficio@ditta.example', 'ufficio@ditta.example', " & Window & ", 0, 0);" &
            "INSERT INTO DocTes (DocId, TpDoc, JSeqDoc) VALUES (10, 'FV', 'A');" &
            "INSERT INTO Sequenze (TpSeq, JSeq, FileFrsFatPA) VALUES ('FV', 'A', 'FATTURA');" &
            "INSERT INTO CliFor (TpConto, JConto, RagSoc, TpAllegatoXmlPA) VALUES ('C', 1, 'Rossi', 'S');" &
            "INSERT INTO FattureTx (DocId, TpConto, JConto, YFat, DFat, NomeFlusso, TpFirma, GeneraPdf, Stato) VALUES (10, 'C', 1, '15', 20261210, 'IT01234567890_00010', 'N', 0, 4)")
        ' The invoice XML is placed in the to-be-signed folder under its flow name; TpFirma is
        ' 'N'.
        File.WriteAllText(Path.Combine(Folder("DaFirmare"), "IT01234567890_00010.xml"), "<?xml version=""1.0"" encoding=""utf-8""?><p:FatturaElettronica xmlns:p=""http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"" versione=""FPR12"">" &
            "<FatturaElettronicaHeader><CessionarioCommittente><DatiAnagrafici><IdFiscaleIVA><IdPaese>IT</IdPaese><IdCodice>09876543210</IdCodice></IdFiscaleIVA></DatiAnagrafici></CessionarioCommittente></FatturaElettronicaHeader>" &
            "<FatturaElettronicaBody><DatiGenerali><DatiGeneraliDocumento><TipoDocumento>TD01</TipoDocumento><Data>2026-12-10</Data><Numero>15</Numero></DatiGeneraliDocumento></DatiGenerali></FatturaElettronicaBody></p:FatturaElettronica>")
    End Sub

    <Fact>
    Public Sub ReWiDeQueueIsPushedAndCommittedAndPulledDataLands()
        Dim Rwd As String = StartReWiDe()
        ' Six queue rows are seeded, and each must be committed: the ReWiDeSync table has to be
        ' empty at the end.
        m_Sql.Execute(Db, "INSERT INTO TabDes (TpTab, JTab, DesTab) VALUES ('CMA', 'VEN', 'Vendita');" &
                      "INSERT INTO CauMagazzino (JTab, JOpeRwd1) VALUES ('VEN', 'SC');" &
                      "INSERT INTO CliFor (TpConto, JConto, RagSoc, PartitaIva) VALUES ('C', 7, 'Enoteca Spa', '09876543210');" &
                      "INSERT INTO Articoli (CaId, Ca, DesArt, Um) VALUES (5, 'VINO75', 'Vino rosso', 'LT');" &
                      "INSERT INTO Depositi (JTab, DesTab, CodICQRF) VALUES ('D1', 'Cantina', 'IT001');" &
                      "INSERT INTO Sequenze (TpSeq, JSeq) VALUES ('DDT', 'A');" &
                      "INSERT INTO DocTes (DocId, TpDoc, JSeqDoc, Anno, YDoc, DDoc, JCauMaga, JDepPri, TpConto, JConto) VALUES (60, 'DDT', 'A', 2026, 3, 20261214, 'VEN', 'D1', 'C', 7);" &
                      "INSERT INTO DocRig (DocId, Riga, CaId, JCauMaga, JDep, Qt) VALUES (60, 1, 5, 'VEN', 'D1', 6);" &
                      "INSERT INTO ReWiDeSync (OpItem, TpItem, IdItem) VALUES ('I', 'M', 0), ('I', 'C', 7), ('I', 'A', 5), ('I', 'D', 60), ('D', 'V', 60), ('T', 'V', 60)")
        ' Files in the server's pull folder are what the registry hands back. Product BIANCO's
        ' TitoloAlcolEff of 12.5 must land in Articoli.Gradazione.
        File.WriteAllText(Path.Combine(Rwd, "pull", "PlusInsProdottiV2.json"), "[{""ProdottoId"": 31, ""CodProdotto"": ""BIANCO"", ""DesProdotto1"": ""Vino bianco"", ""DesProdotto2"": """", " &
            """UmMaga"": ""LT"", ""CodCategoria"": ""VIN"", ""CodClassificazione"": ""D"", ""CodStatoFisico"": ""L"", ""CodCapacita"": ""075"", ""CodColore"": ""B"", ""CodAnnata"": 2025, " &
            """CodZonaViticola"": ""C2"", ""CodDopIgp"": """", ""AttoCert"": """", ""NumCertDOP"": """", ""DataCertDOP"": 0, ""Lotti"": false, ""CodPraticaEno"": """", ""CodProdottoGes"": """", ""TitoloAlcolEff"": 12.5}]")
        ' Registry document 900, number 12, one row of 45.5 of VINO75; it must be stored with
        ' DocRwdId 900.
        File.WriteAllText(Path.Combine(Rwd, "pull", "PlusInsDoc.json"), "[{""DocStart"": true, ""DocEnd"": true, ""CodICQRF"": ""IT001"", ""DocId"": 900, ""Anno"": 2026, ""CodOperazione"": ""CAR"", " &
            """CodCauPlus"": ""VEN"", ""NumDoc"": 12, ""DataDoc"": 20261214, ""NumGiustificativo"": ""B-5"", ""DataGiustificativo"": 20261213, ""CodCliente"": """", ""CodFornitore"": ""F1"", " &
            """CodCommittente"": """", ""RigaId"": 1, ""Sezione"": 1, ""Riga"": 1, ""CodProdotto"": ""VINO75"", ""UmMaga"": ""LT"", ""QtMaga"": 45.5, ""UmPerdita"": """", ""QtPerdita"": 0.0, ""Lotto"": """"}]")

        ' SianProdData must land in ParamRwd.DSianProd.
        File.WriteAllText(Path.Combine(Rwd, "pull", "PlusParamRwd.json"), "[{""SianProdData"": 20261201, ""SianTestData"": 20261130}]")

        ' The pulls ask until the registry has nothing more: the run must end.
        Assert.True(Task.Run(Sub() RunJob("ReWiDeSync")).Wait(60000))

        Assert.Empty(Logged().Where(Function(M) M.Contains("Errore")))
        ' Pushed: the causal, the customer, the item, the stock document, its removal and transfer, each queue row committed.
        Assert.Contains("""SC""", File.ReadAllText(Path.Combine(Rwd, "pushed", "ReWiDeInsCausaliMaga.json")))
        Assert.Contains("Enoteca Spa", File.ReadAllText(Path.Combine(Rwd, "pushed", "ReWiDeInsSoggetti.json")))
        Assert.Contains("VINO75", File.ReadAllText(Path.Combine(Rwd, "pushed", "ReWiDeInsProdottiV1.json")))
        Dim DocPushed As String = File.ReadAllText(Path.Combine(Rwd, "pushed", "ReWiDeInsDoc.json"))
        ' DocId is sent as a JSON string, "60", not as a number.
        Assert.Contains("""DocId"": ""60""", DocPushed)
        Assert.Contains("""CodICQRF"": ""IT001""", DocPushed)
        Assert.Contains("""DocId"": ""60""", File.ReadAllText(Path.Combine(Rwd, "pushed", "ReWiDeTraMvv.json")))
        Assert.Contains("""DocId"": ""60""", File.ReadAllText(Path.Combine(Rwd, "pushed", "ReWiDeDelMvv.json")))
        Assert.Empty(m_Sql.Query(Db, "SELECT * FROM ReWiDeSync").Rows)
        ' Pulled: the registry's product and its stock document.
        Assert.Equal(12.5D, CDec(m_Sql.Query(Db, "SELECT Gradazione FROM Articoli WHERE Ca = 'BIANCO'").Rows(0)(0)))
        Dim Doc As DataRow = m_Sql.Query(Db, "SELECT DocTes.YDoc, DocRig.Ca, DocRig.Qt FROM DocTes INNER JOIN DocRig ON DocRig.DocId = DocTes.DocId WHERE DocTes.DocRwdId = 900").Rows(0)
        ' InvariantCulture keeps 45.5 from being written as "45,5" under an Italian locale.
        Assert.Equal({"12", "VINO75", "45.5"}, Doc.ItemArray.Select(Function(V) Convert.ToString(V, Globalization.CultureInfo.InvariantCulture)).ToArray())
        Assert.Equal(20261201, CInt(m_Sql.Query(Db, "SELECT DSianProd FROM ParamRwd").Rows(0)(0)))
        Assert.Contains("ReWiDeSync (Ditta) - OK", Logged())
    End Sub

    <Fact>
    Public Sub ReWiDeStockDifferencesAreMailed()
        Dim Rwd As String = StartReWiDe()
        ' Service 22 has a plan row with TExec 0 and DLastExec 0, so it is due. The depot holds 45
        ' of the item, while the registry file says 40.
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg) VALUES (22, 'cantina@ditta.example', 'Giacenze ReWiDe [DATA]', 'Differenze');" &
                      "INSERT INTO MailServicePlan (ServiceId, Riga, TExec, DLastExec) VALUES (22, 1, 0, 0);" &
                      "INSERT INTO Depositi (JTab, DesTab, CodICQRF) VALUES ('D1', 'Cantina', 'IT001');" &
                      "INSERT INTO Articoli (CaId, Ca, DesArt, Um) VALUES (5, 'VINO75', 'Vino rosso', 'LT');" &
                      "INSERT INTO Esistenze (JDep, CaId, QtEsi) VALUES ('D1', 5, 45)")
        File.WriteAllText(Path.Combine(Rwd, "pull", "PlusGiacenze.json"), "[{""CodICQRF"": ""IT001"", ""CodProdotto"": ""VINO75"", ""UmMaga"": ""LT"", ""QtMagaEsi"": 40.0}]")

        RunJob("ReWiDeMailControlloEsistenzePlusReWiDe")

        Assert.Empty(Logged().Where(Function(M) M.Contains("Errore")))
        Dim Mail As String = WaitMails(1).Single()
        Assert.Contains("Subject: Giacenze ReWiDe", Mail)
        Assert.Contains("VINO75", Mail)
        Assert.Contains("Cantina", Mail)
        ' The work table used to build the comparison is emptied after the mail is sent.
        Assert.Empty(m_Sql.Query(Db, "SELECT * FROM GiacenzeReWiDe").Rows)
    End Sub

    <Fact>
    Public Sub ReWiDeDocumentsWithNothingForTheRegistryHoldBackNoLaterOne()
        Dim Rwd As String = StartReWiDe()
        ' The older documents (61, 71) are in a depot without a registry code; 60 and 70 are not.
        m_Sql.Execute(Db, "INSERT INTO CauMagazzino (JTab, JOpeRwd1) VALUES ('VEN', 'SC');" &
                      "INSERT INTO CliFor (TpConto, JConto, RagSoc) VALUES ('C', 7, 'Enoteca Spa');" &
                      "INSERT INTO Articoli (CaId, Ca, DesArt, Um) VALUES (5, 'VINO75', 'Vino rosso', 'LT');" &
                      "INSERT INTO Depositi (JTab, DesTab, CodICQRF) VALUES ('D1', 'Cantina', 'IT001'), ('D2', 'Negozio', '');" &
                      "INSERT INTO Sequenze (TpSeq, JSeq) VALUES ('DDT', 'A');" &
                      "INSERT INTO DocTes (DocId, TpDoc, JSeqDoc, Anno, YDoc, DDoc, JCauMaga, JDepPri, TpConto, JConto) VALUES " &
                      "(60, 'DDT', 'A', 2026, 3, 20261214, 'VEN', 'D1', 'C', 7), (61, 'DDT', 'A', 2026, 2, 20261201, 'VEN', 'D2', 'C', 7), " &
                      "(70, 'DDT', 'A', 2026, 5, 20261214, 'VEN', 'D1', 'C', 7), (71, 'DDT', 'A', 2026, 4, 20261201, 'VEN', 'D2', 'C', 7);" &
                      "INSERT INTO DocTesExt (DocId) VALUES (70), (71);" &
                      "INSERT INTO DocRig (DocId, Riga, CaId, JCauMaga, JDep, Qt) VALUES (60, 1, 5, 'VEN', 'D1', 6), (61, 1, 5, 'VEN', 'D2', 6), (70, 1, 5, 'VEN', 'D1', 6), (71, 1, 5, 'VEN', 'D2', 6);" &
                      "INSERT INTO ReWiDeSync (OpItem, TpItem, IdItem) VALUES ('I', 'D', 61), ('I', 'D', 60), ('I', 'V', 71), ('I', 'V', 70)")

        ' The timeout makes a run that never ends fail the test instead of hanging it.
        Assert.True(Task.Run(Sub() RunJob("ReWiDeSync")).Wait(60000))

        Assert.Empty(Logged().Where(Function(M) M.Contains("Errore")))
        ' 60 is pushed even though 61 was queued before it.
        Assert.Contains("""DocId"": ""60""", File.ReadAllText(Path.Combine(Rwd, "pushed", "ReWiDeInsDoc.json")))
        ' Queue row ('I','V',70) for the document with a DocTesExt row is pushed through
        ' ReWiDeInsMvv.
        Assert.Contains("""DocId"": ""70""", File.ReadAllText(Path.Combine(Rwd, "pushed", "ReWiDeInsMvv.json")))
        ' 61 and 71, which have nothing for the registry, stay queued.
        Assert.Equal({61, 71}, m_Sql.Query(Db, "SELECT IdItem FROM ReWiDeSync ORDER BY IdItem").Rows.Cast(Of DataRow).Select(Function(R) CInt(R(0))).ToArray())
    End Sub

    <Fact>
    Public Sub ReWiDeRefusedCredentialsEndEachStepAndAFailedCheckReachesNoCaller()
        StartReWiDe()
        ' StartReWiDe seeded the password the server accepts; 'scaduta' makes the server refuse
        ' it.
        m_Sql.Execute(Db, "UPDATE ParamRwd SET PswUtente = 'scaduta';" &
                      "INSERT INTO TabDes (TpTab, JTab, DesTab) VALUES ('CMA', 'VEN', 'Vendita');" &
                      "INSERT INTO CauMagazzino (JTab, JOpeRwd1) VALUES ('VEN', 'SC');" &
                      "INSERT INTO ReWiDeSync (OpItem, TpItem, IdItem) VALUES ('I', 'M', 0)")

        ' The run ends; the refused batch stays queued for the next one.
        Assert.True(Task.Run(Sub() RunJob("ReWiDeSync")).Wait(60000))

        ' The log source joins the job name and the step name with no separator.
        Assert.Contains(Logged(), Function(M) M.Contains("ReWiDeSyncReWiDeInsCausaliMaga (Ditta) - Errore autenticazione"))
        Assert.Single(m_Sql.Query(Db, "SELECT * FROM ReWiDeSync").Rows)
        ' Built without a log object, the stock check keeps its failure (no registry settings) to itself.
        m_Sql.Execute(Db, "DELETE FROM ParamRwd")
        ' The test makes no assertion here; it passes when this call returns without throwing.
        Call New Global.GoPlusService.GoPlusServiceReWiDe(m_Azienda, False, Nothing).MailControlloEsistenzePlusReWiDe("cantina@ditta.example", "Giacenze", "Differenze")
    End Sub

    ''' <summary>The ReWiDe stand-in (stubs/rewide) on a free port, the company's ReWiDe settings pointing at it; returns its data folder.</summary>
    Private Function StartReWiDe() As String
        Dim Port As Integer = FreePort()
        Dim DataDir As String = NewTempDir()
        ' Created before the server starts so that tests can drop pull files into it.
        Directory.CreateDirectory(Path.Combine(DataDir, "pull"))
        ' The last two arguments, cantina and segreta, are the credentials the server accepts, and
        ' they match CodUtente and PswUtente below.
        m_Servers.Add(StartListening(Python, """" & Path.Combine(RepoRoot(), "stubs", "rewide", "rewidews.py") & """ " & Port & " """ & DataDir & """ cantina segreta", Port))
        ' The flag is turned on both in the registry row and in the company's ParamGen.
        m_Sql.Execute("Plus", "UPDATE Aziende SET ReWiDeSync = 1")
        m_Sql.Execute(Db, "UPDATE ParamGen SET ReWiDeSync = 1;" &
                      "INSERT INTO ParamRwd (Url, CodUtente, PswUtente, CodDominio, CodAzienda, SmtpUser, TSyncIni, TSyncFin, TSyncInt) " &
                      "VALUES ('http://127.0.0.1:" & Port & "', 'cantina', 'segreta', 'VINI', 'AZ01', 'SRV', 1, 235959, 0)")
        Return DataDir
    End Function

    <Fact>
    Public Sub CustomsFilesAreSentTheirOutcomesLoadedAndReportedForBothEnvironments()
        ' The server's password equals the one in ParamAcc, so authentication succeeds.
        Dim Dogane As String = StartDogane("giusta")
        Directory.CreateDirectory(Path.Combine(Dogane, "R", "emcs"))
        ' A file in the server's R\emcs folder must end up in DoganeEmcs for environment R.
        File.WriteAllText(Path.Combine(Dogane, "R", "emcs", "e-AD1.xml"), "<eAD>1</eAD>")
        ' The P file is well formed; the R file '<DAS>2' is cut off.
        m_Sql.Execute(Db, "INSERT INTO DoganeTes (TpAmbiente, CodFlusso, FileXml) VALUES ('P', 'DAS001', '<DAS>1</DAS>'), ('R', 'DAS002', '<DAS>2')")

        RunJob("WebServiceDoganeSync")

        Assert.Empty(Logged().Where(Function(M) M.Contains("Errore")))
        Dim Files As DataRow() = m_Sql.Query(Db, "SELECT TpAmbiente, Stato, Errore, Riportato, Protocollo FROM DoganeTes ORDER BY FileId").Rows.Cast(Of DataRow).ToArray()
        ' Columns in order: environment, Stato, Errore, Riportato, Protocollo.
        Assert.Equal({"P", "2", "False", "True", "P000001"}, Files(0).ItemArray.Select(Function(V) V.ToString).ToArray())
        ' The cut-off R file is still reported and numbered, but it is flagged with an error.
        Assert.Equal({"R", "2", "True", "True", "R000002"}, Files(1).ItemArray.Select(Function(V) V.ToString).ToArray())
        ' The server saves a received file as protocol_flow.xml under P\ricevuti.
        Assert.True(File.Exists(Path.Combine(Dogane, "P", "ricevuti", "P000001_DAS001.xml")))
        Assert.Equal("<eAD>1</eAD>", m_Sql.Query(Db, "SELECT FileXml FROM DoganeEmcs WHERE TpAmbiente = 'R'").Rows(0)(0))
        ' One report mail is expected per environment.
        Dim Mails As List(Of String) = WaitMails(2)
        Assert.Contains(Mails, Function(M) M.Contains("Ambiente di PROVA") AndAlso M.Contains("DAS001"))
        Assert.Contains(Mails, Function(M) M.Contains("Ambiente REALE") AndAlso M.Contains("reportrowerr") AndAlso M.Contains("DAS002"))
        ' A run with no exchange error leaves the exchange unlocked.
        Assert.False(CBool(m_Sql.Query(Db, "SELECT LockedWs FROM ParamAcc").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub CustomsErrorIsMailedAndLocksTheExchangeUntilReleased()
        ' The server expects "altra" while the settings send "giusta", so login fails.
        StartDogane("altra")
        m_Sql.Execute(Db, "INSERT INTO DoganeTes (TpAmbiente, CodFlusso, FileXml) VALUES ('P', 'DAS001', '<DAS>1</DAS>')")

        RunJob("WebServiceDoganeSync")

        Dim Locked As DataRow = m_Sql.Query(Db, "SELECT LockedWs, ErroreWs FROM ParamAcc").Rows(0)
        Assert.True(CBool(Locked("LockedWs")))
        Assert.Contains("Autenticazione fallita", Locked("ErroreWs").ToString)
        Assert.Contains(WaitMails(1), Function(M) M.Contains("Errore servizio telematico doganale - Ditta Spa - Ambiente di PROVA") AndAlso M.Contains("(InviaFilesWs) - Autenticazione fallita"))
        ' Locked: the next runs leave the files alone.
        m_Sql.Execute(Db, "UPDATE ParamAcc SET PasswordWs = 'giusta'")
        ' The password now matches, but the lock still has to keep this run from sending.
        RunJob("WebServiceDoganeSync")
        ' Stato 0 means the file was never sent.
        Assert.Equal(0, CInt(m_Sql.Query(Db, "SELECT Stato FROM DoganeTes").Rows(0)(0)))
    End Sub

    ''' <summary>The customs stand-in (stubs/dogane) on a free port with user doganiere/Password, the company's customs settings pointing at it as doganiere/giusta; returns its data folder.</summary>
    Private Function StartDogane(Password As String) As String
        Dim Port As Integer = FreePort()
        Dim DataDir As String = NewTempDir()
        ' The server reads its accepted user and password from utenti.json.
        File.WriteAllText(Path.Combine(DataDir, "utenti.json"), "{""doganiere"": """ & Password & """}")
        m_Servers.Add(StartListening(Python, """" & Path.Combine(RepoRoot(), "stubs", "dogane", "doganews.py") & """ " & Port & " """ & DataDir & """", Port))
        ' The settings always send "giusta"; the Password argument alone decides whether the
        ' server accepts them.
        m_Sql.Execute(Db, "INSERT INTO ParamAcc (TpAmbienteWs, PathWs, UserNameWs, PasswordWs, MailSmtpUserWs, MailToWs, TSyncIniWs, TSyncFinWs, TSyncIntWs) " &
                      "VALUES ('PR', 'http://127.0.0.1:" & Port & "', 'doganiere', 'giusta', 'SRV', 'accise@ditta.example', 1, 235959, 0)")
        Return DataDir
    End Function

    ''' <summary>A fixed-width EDI record of Length characters: its tag, then each text at its 0-based position.</summary>
    Private Shared Function Rec(Tag As String, Length As Integer, ParamArray Fields() As Object) As String
        ' The record is the tag padded with spaces to Length. A tag longer than Length gives a
        ' negative count, which throws.
        Dim Chars As Char() = (Tag & New String(" "c, Length - Tag.Length)).ToCharArray()
        ' Fields come in pairs of offset and text, and an odd count overruns the array. For
        ' example, Rec("DTM", 11, 3, "20261220") puts "DTM" at 0 and the date at 3–10.
        For i As Integer = 0 To Fields.Length - 1 Step 2
            Dim Text As String = CStr(Fields(i + 1))
            ' Text that would run past Length throws; a later pair overwrites an earlier one where
            ' they overlap.
            Text.CopyTo(0, Chars, CInt(Fields(i)), Text.Length)
        Next
        Return New String(Chars)
    End Function

    ''' <summary>Runs one job Sub of the service for the company, as EseguiServizi does.</summary>
    Private Sub RunJob(Name As String)
        ' The name must match a non-public instance method exactly. The job runs synchronously,
        ' and any exception it throws reaches the test wrapped in a TargetInvocationException.
        GetType(Global.GoPlusService.GoPlusService).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, New Object() {m_Azienda})
    End Sub

    Private Sub SetField(Name As String, Value As Object)
        ' Writes the private field directly, standing in for OnStart's registry read.
        GetType(Global.GoPlusService.GoPlusService).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(m_Service, Value)
    End Sub

    ''' <summary>The mails the sink got (at least Count, waiting up to 10 s), base64 bodies decoded.</summary>
    Private Function WaitMails(Count As Integer) As List(Of String)
        ' After 10 seconds it returns whatever has arrived, so a short count shows up as a failed
        ' assertion in the test.
        Dim Deadline As DateTime = DateTime.Now.AddSeconds(10)
        Do While m_Smtp.Messages().Count < Count AndAlso DateTime.Now < Deadline
            Threading.Thread.Sleep(200)
        Loop
        ' This returns every mail the sink got during this test, not only those beyond Count.
        Return m_Smtp.DecodedMessages()
    End Function

    Private Function Logged() As List(Of String)
        Return EventLogMessages().Skip(m_LogStart).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Servers are stopped first, then the SMTP sink and the database.
        For Each Server As Process In m_Servers
            StopProcess(Server)
        Next
        m_Smtp.Dispose()
        m_Sql.Dispose()
    End Sub
End Class
