' 012 GoPlusService: the mail reports, each job run for one company as the dispatch
' runs it (the private job Sub with the GoAzienda the dispatch builds) against the SQL Server
' stand-in, its mail read back from the SMTP sink.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports GoMailReport

''' <summary>
''' Drives each mail report job of the service directly, one per test. A test seeds the company and
''' shared databases through SqlStandIn, then calls the job's private Sub by reflection with a
''' GoAzienda. It then parses the raw messages SmtpSink collected and asserts on recipients,
''' subjects, HTML bodies and attachments. The constructor sets the service's private fields and a
''' loopback SMTP account, so every Run sends to the sink. Run turns any event log message
''' containing "Errore" into a failed assertion. Dates are yyyyMMdd integers built by Day relative
''' to the current date, so every window stays valid whenever the tests run.
''' </summary>
Public Class MailReportsTests
    Implements IDisposable

    ''' <summary>
    ''' Name of the one company database: it is the target of the seeding statements and the
    ''' database the GoAzienda in Run points at, so each job reads what the test wrote. The other
    ''' target, "Plus", holds the rows shared by companies: SMTP users, companies, users and their
    ''' accesses.
    ''' </summary>
    Private Const Db As String = "Ditta"
    ''' <summary>
    ''' xUnit builds a fresh instance for every Fact, so each test starts on its own empty tables;
    ''' Dispose releases them.
    ''' </summary>
    Private ReadOnly m_Sql As New SqlStandIn()
    ''' <summary>
    ''' Collects every message sent to its port. Received reads all of them, so a test sees every
    ''' mail sent since construction, including those of earlier Runs in the same test.
    ''' </summary>
    Private ReadOnly m_Smtp As New SmtpSink()
    ''' <summary>
    ''' The single service instance the job Subs are invoked on; its private fields are set by
    ''' reflection instead of running OnStart.
    ''' </summary>
    Private ReadOnly m_Service As New Global.GoPlusService.GoPlusService()
    ''' <summary>
    ''' Fresh temporary folder, given both to m_DirProgrammi and to the GoAzienda built in Run.
    ''' </summary>
    Private ReadOnly m_Dir As String = NewTempDir()
    ''' <summary>
    ''' Today in the same yyyyMMdd encoding as Day(0), used where rows must fall on the current
    ''' date.
    ''' </summary>
    Private ReadOnly m_Today As Integer = Now.Year * 10000 + Now.Month * 100 + Now.Day

    Public Sub New()
        ' The fields OnStart fills from the registry.
        SetField("m_ConnectionString", m_Sql.ConnectionString)
        SetField("m_DirProgrammi", m_Dir)
        SetField("m_Debug", True)
        ' The SMTP account the jobs resolve to: loopback at the sink's port with both SSL flags 0,
        ' so the service connects in plain text to the sink. Its MailFrom is the sender expected
        ' when a report sets none of its own.
        m_Sql.Execute("Plus", "INSERT INTO SmtpUsers (SmtpUser, MailServer, MailFrom, MailPort, MailSsl, MailImpSsl) VALUES ('SRV', '127.0.0.1', 'servizio@ditta.it', " & m_Smtp.Port & ", 0, 0)")
        ' Links the company to that account through its SmtpUser key 'SRV'.
        m_Sql.Execute(Db, "INSERT INTO ParamGen (MailSmtpUser) VALUES ('SRV')")
        ' Account C 1 is the customer of the test documents; account F 7 is the agent whose
        ' address receives delivery notices.
        m_Sql.Execute(Db, "INSERT INTO CliFor (TpConto, JConto, RagSoc, EMail) VALUES ('C', 1, 'Rossi Srl', 'rossi@cliente.it'), ('F', 7, 'Agente Bianchi', 'bianchi@agente.it')")
    End Sub

    <Fact>
    Public Sub DeliveryDueGoesToFixedAgentAndCompilerAddresses()
        ' Sequence OCL/A notifies deliveries due within 3 days. Its recipient types M, A and C
        ' resolve to the fixed MailTo1, the document's agent and the compiling employee, with one
        ' mail per address.
        m_Sql.Execute(Db, "INSERT INTO SequenzeMail (TpSeq, JSeq, NotDConsegna, ObjDConsegna, MsgDConsegna, GgDConsegna, MailFrom, TpMailTo1, TpMailTo2, TpMailTo3, MailTo1) VALUES ('OCL', 'A', 1, 'Ordini in consegna', 'Consegne al [DATA]', 3, 'ordini@ditta.it', 'M', 'A', 'C', 'ufficio@ditta.it')")
        m_Sql.Execute(Db, "INSERT INTO Dipendenti (JTab, EMail) VALUES ('MR', 'mario@ditta.it')")
        ' Document 1 carries agent 7 and compiler MR; document 2 has neither.
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc, TpConto, JConto, JAgente, JCompilatore) VALUES (1, 'OCL', 2026, 'A', '125', 'C', 1, 7, 'MR'), (2, 'OCL', 2026, 'A', '126', 'C', 1, 0, '')")
        ' Document 1's open line was due yesterday, inside the window. Document 2's line is due in
        ' 5 days, beyond the 3, so no mail lists 2026/A/126.
        m_Sql.Execute(Db, "INSERT INTO DocRig (DocId, Evaso, DConsegna) VALUES (1, 'N', " & Day(-1) & "), (2, 'N', " & Day(5) & ")")
        Run("MailSequenzeDocumentiInConsegna")
        Dim Mails = Received()
        ' Sorting the To headers keeps the check independent of the order in which the job sends.
        Assert.Equal({"bianchi@agente.it", "mario@ditta.it", "ufficio@ditta.it"}, Mails.Select(Function(M) M.Header("To")).OrderBy(Function(T) T).ToArray())
        Assert.All(Mails, Sub(M) Assert.Equal("Ordini in consegna", M.Header("Subject")))
        Assert.All(Mails, Sub(M) Assert.Contains("2026/A/125", M.Body))
        Assert.All(Mails, Sub(M) Assert.DoesNotContain("2026/A/126", M.Body))
        ' The sender comes from the sequence's MailFrom, not from the SMTP account.
        Assert.Contains("ordini@ditta.it", Mails(0).Header("From"))
    End Sub

    <Fact>
    Public Sub ExpiryWindowRunsFromTheDueDate()
        ' A 10-day window on DScadenza. With no MailFrom on the sequence, the account's sender is
        ' expected.
        m_Sql.Execute(Db, "INSERT INTO SequenzeMail (TpSeq, JSeq, NotDScadenza, ObjDScadenza, MsgDScadenza, GgDScadenza, TpMailTo1, MailTo1) VALUES ('FVE', 'F', 1, 'Fatture scadute', 'Al [DATA]', 10, 'M', 'amm@ditta.it')")
        ' Due 3 days ago falls inside the 10 days; 11 days ago falls outside; 2 days ahead is not
        ' yet due. So only invoice 7 is listed.
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc, JConto, DScadenza) VALUES (1, 'FVE', 2026, 'F', '7', 1, " & Day(-3) & "), (2, 'FVE', 2026, 'F', '8', 1, " & Day(-11) & "), (3, 'FVE', 2026, 'F', '9', 1, " & Day(2) & ")")
        Run("MailSequenzeDocumentiInScadenza")
        Dim Mail = Received().Single()
        Assert.Equal("amm@ditta.it", Mail.Header("To"))
        Assert.Contains("2026/F/7", Mail.Body)
        Assert.DoesNotContain("2026/F/8", Mail.Body)
        Assert.DoesNotContain("2026/F/9", Mail.Body)
        Assert.Contains("servizio@ditta.it", Mail.Header("From"))
    End Sub

    <Fact>
    Public Sub IntentLetterMailFillsThePlaceholders()
        ' The message text holds the placeholders the job fills per letter; MailGg gives a 5-day
        ' window.
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg, MailGg) VALUES (4, 'iva@ditta.it', 'Lettera d''intento', 'Lettera [NLETTERA] di [RAGSOC] da comunicare entro [DCOMUNICA]', 5)")
        m_Sql.Execute(Db, "UPDATE CliFor SET RagSup = '', Indirizzo = 'Via Roma 1', Cap = '20100', Citta = 'Milano', Provincia = 'MI'")
        ' L-12 must be communicated in 3 days, within the 5, and is mailed; L-13, in 9 days, is
        ' not.
        m_Sql.Execute(Db, "INSERT INTO LettereIntenti (JConto, NLettera, DComunica) VALUES (1, 'L-12', " & Day(3) & "), (1, 'L-13', " & Day(9) & ")")
        Run("MailLettereIntento")
        Dim Mail = Received().Single()
        Assert.Equal("iva@ditta.it", Mail.Header("To"))
        ' [DCOMUNICA] is the stored yyyyMMdd date rendered as dd/MM/yyyy. [RAGSOC] comes from the
        ' CliFor row of account 1.
        Assert.Contains("Lettera L-12 di Rossi Srl da comunicare entro " & Now.AddDays(3).ToString("dd/MM/yyyy"), Mail.Body)
    End Sub

    <Fact>
    Public Sub OfferPriceListsExpiringWithinTheDays()
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg, MailGg) VALUES (10, 'listini@ditta.it', 'Listini in scadenza', 'Al [DATA]', 7)")
        m_Sql.Execute(Db, "INSERT INTO Articoli (Ca, CaId, DesArt) VALUES ('VITE-8', 1, 'Vite M8'), ('DADO-8', 2, 'Dado M8')")
        ' With the 7-day window, article 1's offer expiring in 6 days is listed and article 2's,
        ' in 8 days, is not.
        m_Sql.Execute(Db, "INSERT INTO ListiniOfferte (CaId, DScadenza) VALUES (1, " & Day(6) & "), (2, " & Day(8) & ")")
        Run("MailListiniOffertaInScadenza")
        Dim Mail = Received().Single()
        Assert.Equal("Listini in scadenza", Mail.Header("Subject"))
        Assert.Contains("Vite M8", Mail.Body)
        Assert.DoesNotContain("Dado M8", Mail.Body)
    End Sub

    <Fact>
    Public Sub LateOrdersWithTheWorkbookFromTheTemplate()
        ' Only service 7 sets MailExcel 1, so only its mail should carry the workbook.
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg, MailType, MailExcel) VALUES (7, 'vendite@ditta.it', 'Ordini clienti in ritardo', 'Al [DATA]', '', 1), (8, 'acquisti@ditta.it', 'Ordini fornitori in ritardo', 'Al [DATA]', '', 0)")
        ' Enables late-order mails on every existing account, with MailOrdRitGgPos 10.
        m_Sql.Execute(Db, "UPDATE CliFor SET MailOrdRit = 1, MailOrdRitGgPos = 10")
        m_Sql.Execute(Db, "INSERT INTO CliFor (TpConto, JConto, RagSoc, MailOrdRit, MailOrdRitGgPos) VALUES ('F', 9, 'Fornitore Verdi', 1, 10)")
        m_Sql.Execute(Db, "INSERT INTO Articoli (Ca, CaId, DesArt, Marca) VALUES ('VITE-8', 1, 'Vite M8', 'ACM')")
        m_Sql.Execute(Db, "INSERT INTO TabDes (TpTab, JTab, DesTab) VALUES ('MAR', 'ACM', 'Acme')")
        m_Sql.Execute(Db, "INSERT INTO ArticoliContGen (JDep, CaId, VarId, QtEsi) VALUES ('01', 1, 0, 40)")
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc, DDoc, TpConto, JConto) VALUES (1, 'OCL', 2026, 'A', '12', 20260105, 'C', 1), (2, 'OFN', 2026, 'B', '3', 20260106, 'F', 9)")
        ' OCL row 1 has 100 ordered and 30 delivered and was due 2 days ago, so it is late with 70
        ' still open. Row 2 is due in 4 days and stays out. The OFN row is a day late.
        m_Sql.Execute(Db, "INSERT INTO DocRig (DocId, TpDoc, Riga, DDoc, CaId, JDep, DesArt, Um, Qt, QtEvaso, DConsegna) VALUES (1, 'OCL', 1, 20260105, 1, '01', 'Vite M8', 'PZ', 100, 30, " & Day(-2) & "), (1, 'OCL', 2, 20260105, 1, '01', 'Vite M8 lunga', 'PZ', 5, 0, " & Day(4) & "), (2, 'OFN', 1, 20260106, 1, '01', 'Vite M8', 'PZ', 500, 0, " & Day(-1) & ")")
        ' The program looks for its templates, and writes the workbook, in its own folder.
        Dim AppDir As String = My.Application.Info.DirectoryPath
        Dim Template As String = Path.Combine(AppDir, "CustomerOrdersTemplate.xlsx")
        ' The template is copied in only when missing and deleted afterwards only in that case, so
        ' a template already there is left as it was.
        Dim Copied As Boolean = Not File.Exists(Template)
        ' The source is the template deployed next to the service assembly.
        If Copied Then File.Copy(Path.Combine(Path.GetDirectoryName(GetType(Global.GoPlusService.GoPlusService).Assembly.Location), "CustomerOrdersTemplate.xlsx"), Template)
        Try
            ' The document type follows the GoAzienda as the job Sub's extra argument.
            Run("MailOrdiniInRitardoDiConsegna", "OCL")
            Run("MailOrdiniInRitardoDiConsegna", "OFN")
            Dim Mails = Received().OrderBy(Function(M) M.Header("To")).ToList()
            ' Sorted by address, index 0 is the supplier mail and index 1 the customer mail.
            Assert.Equal({"acquisti@ditta.it", "vendite@ditta.it"}, Mails.Select(Function(M) M.Header("To")).ToArray())
            Assert.Contains("Fornitore Verdi", Mails(0).Body)
            Assert.Empty(Mails(0).Attachments)
            Assert.Contains("Rossi Srl", Mails(1).Body)
            ' The brand code ACM shows through its TabDes MAR description.
            Assert.Contains("Acme", Mails(1).Body)
            Assert.DoesNotContain("Vite M8 lunga", Mails(1).Body)
            Assert.Equal({"CustomerOrders.xlsx"}, Mails(1).Attachments.ToArray())
            ' The workbook is read back from the program folder where the job wrote it.
            Using Book = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(Path.Combine(AppDir, "CustomerOrders.xlsx"), False)
                Dim Rows = Book.WorkbookPart.WorksheetParts.First().Worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Row)().ToList()
                ' Two rows, one of them the late line; the line due in 4 days is not exported.
                Assert.Equal(2, Rows.Count)
                ' The data row starts with the document number. One of its cells holds the open
                ' quantity, 100 − 30 = 70.
                Assert.Equal("12", Rows(1).Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell)().First().InnerText)
                Assert.Contains(Rows(1).Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell)(), Function(C) C.InnerText = "70")
            End Using
        Finally
            ' Removes the generated workbook even when an assertion fails.
            File.Delete(Path.Combine(AppDir, "CustomerOrders.xlsx"))
            If Copied Then File.Delete(Template)
        End Try
    End Sub

    <Fact>
    Public Sub SupplierOrdersOfMailTypeSOnlyForItemsUnderTheirMinimumStock()
        ' MailType 'S' limits the supplier report to items under their minimum stock.
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg, MailType) VALUES (8, 'acquisti@ditta.it', 'Ordini fornitori in ritardo', '', 'S')")
        m_Sql.Execute(Db, "INSERT INTO CliFor (TpConto, JConto, RagSoc, MailOrdRit, MailOrdRitGgPos) VALUES ('F', 9, 'Fornitore Verdi', 1, 10)")
        ' Article 1 has a minimum of 50 and article 2 a minimum of 10; both have 40 in stock.
        m_Sql.Execute(Db, "INSERT INTO Articoli (Ca, CaId, DesArt, ScortaMin) VALUES ('VITE-8', 1, 'Vite M8', 50), ('DADO-8', 2, 'Dado M8', 10)")
        m_Sql.Execute(Db, "INSERT INTO ArticoliContGen (JDep, CaId, QtEsi) VALUES ('01', 1, 40), ('01', 2, 40)")
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc, TpConto, JConto) VALUES (1, 'OFN', 2026, 'B', '3', 'F', 9)")
        m_Sql.Execute(Db, "INSERT INTO DocRig (DocId, TpDoc, Riga, CaId, JDep, DesArt, Um, Qt, DConsegna) VALUES (1, 'OFN', 1, 1, '01', 'Vite M8', 'PZ', 100, " & Day(-1) & "), (1, 'OFN', 2, 2, '01', 'Dado M8', 'PZ', 100, " & Day(-1) & ")")
        ' First run: 40 < 50 lists article 1, and 40 ≥ 10 leaves article 2 out.
        Run("MailOrdiniInRitardoDiConsegna", "OFN")
        ' With the minimum stock kept per depot the depot's minimum counts.
        m_Sql.Execute(Db, "UPDATE ParamGen SET ScorteDeposito = 1")
        ' The depot minimums reverse the result: 40 ≥ 5 drops article 1 and 40 < 45 lists article
        ' 2.
        m_Sql.Execute(Db, "INSERT INTO ScorteDeposito (CaId, JDep, ScortaMin) VALUES (1, '01', 5), (2, '01', 45)")
        Run("MailOrdiniInRitardoDiConsegna", "OFN")
        Dim Mails = Received()
        ' Both runs send, so the sink holds one message per run.
        Assert.Equal(2, Mails.Count)
        Assert.Single(Mails, Function(M) M.Body.Contains("Vite M8") AndAlso Not M.Body.Contains("Dado M8"))
        Assert.Single(Mails, Function(M) M.Body.Contains("Dado M8") AndAlso Not M.Body.Contains("Vite M8"))
    End Sub

    <Fact>
    Public Sub JobsOverBudget()
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg) VALUES (11, 'commesse@ditta.it', 'Commesse fuori budget', 'Al [DATA]')")
        ' The body identifies a job as year/sequence/number, e.g. 2026/C/4.
        m_Sql.Execute(Db, "INSERT INTO Commesse (CommessaId, AnnoCommessa, JSeqCommessa, YCommessa, DCommessa, DesCommessa, Stato, ABudgetMan, ABudgetCosti) VALUES (1, 2026, 'C', 4, 20260110, 'Impianto Alfa', 'A', 10, 0), (2, 2026, 'C', 5, 20260111, 'Impianto Beta', 'A', 0, 1000), (3, 2026, 'C', 6, 20260112, 'Impianto Gamma', 'C', 1, 1)")
        ' Job 1 has 12 hours on a TpTot 30 movement against a budget of 10 hours, so it is over.
        ' Job 2 has 600 of TpTot 10 against costs of 1000, and the assertion shows the TpTot 90
        ' movement of 900 does not push it over. Job 3 exceeds both budgets but has Stato 'C' and
        ' is left out.
        m_Sql.Execute(Db, "INSERT INTO CommesseMov (CommessaId, DReg, TpTot, QtOre, Importo) VALUES (1, 20260201, 30, 12, 300), (2, 20260201, 10, 0, 600), (2, 20260202, 90, 0, 900), (3, 20260201, 30, 50, 50)")
        Run("MailCommesseFuoriBudget")
        Dim Mail = Received().Single()
        Assert.Equal("Commesse fuori budget", Mail.Header("Subject"))
        Assert.Contains("2026/C/4", Mail.Body)
        Assert.DoesNotContain("Impianto Beta", Mail.Body)
        Assert.DoesNotContain("Impianto Gamma", Mail.Body)
    End Sub

    <Fact>
    Public Sub RemindersToEachLateSupplier()
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg, MailGg) VALUES (12, 'acquisti@ditta.it', 'Sollecito consegna', 'Vi ricordiamo al [DATA]', 5)")
        m_Sql.Execute(Db, "INSERT INTO CliFor (TpConto, JConto, RagSoc, EMailOfnRit) VALUES ('F', 9, 'Verdi Spa', 'ordini@verdi.it'), ('F', 10, 'Neri Spa', 'ordini@neri.it')")
        m_Sql.Execute(Db, "INSERT INTO Articoli (Ca, CaId, DesArt) VALUES ('VITE-8', 1, 'Vite M8')")
        ' Both orders are open (Evaso 'N'). The reminder goes to the supplier's EMailOfnRit, not
        ' to the service's MailTo.
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc, TpConto, JConto, Evaso, Sospeso) VALUES (1, 'OFN', 2026, 'B', '3', 'F', 9, 'N', 1), (2, 'OFN', 2026, 'B', '4', 'F', 10, 'N', 1)")
        ' In the 5-day window, supplier 9's line, 2 days late, is reminded; supplier 10's line, 9
        ' days late, is not.
        m_Sql.Execute(Db, "INSERT INTO DocRig (DocId, TpDoc, Riga, CaId, DesArt, Um, Qt, DConsegna) VALUES (1, 'OFN', 1, 1, 'Vite M8', 'PZ', 100, " & Day(-2) & "), (2, 'OFN', 1, 1, 'Vite M8 inox', 'PZ', 100, " & Day(-9) & ")")
        Run("MailSollecitoFornitoriPerOrdiniInRitardoDiConsegna")
        Dim Mail = Received().Single()
        Assert.Equal("ordini@verdi.it", Mail.Header("To"))
        Assert.Contains("Vite M8", Mail.Body)
        Assert.DoesNotContain("inox", Mail.Body)
    End Sub

    <Fact>
    Public Sub PurchasePricesAtZeroAndLifoDifferences()
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg) VALUES (13, 'magazzino@ditta.it', 'Errori LIFO', '')")
        m_Sql.Execute(Db, "INSERT INTO Articoli (Ca, CaId, DesArt, Um) VALUES ('VITE-8', 1, 'Vite M8', 'PZ'), ('DADO-8', 2, 'Dado M8', 'PZ')")
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc, TpConto, JConto, YDocExt, DDoc) VALUES (1, 'BFN', 2026, 'B', '3', 'F', 7, 'DDT-881', 20260301)")
        m_Sql.Execute(Db, "INSERT INTO DocRig (DocId, Riga, CaId, DesArt, Um, Qt, PzNetto) VALUES (1, 1, 1, 'Vite M8', 'PZ', 10, 0), (1, 2, 2, 'Dado M8', 'PZ', 10, 1.5)")
        m_Sql.Execute(Db, "INSERT INTO ArticoliContGen (JDep, CaId, QtEsi) VALUES ('01', 2, 30)")
        ' Article 2 has 30 in stock against a LIFO quantity of 25, which triggers the difference
        ' mail. The zero-price mail is identified by the external number YDocExt.
        m_Sql.Execute(Db, "INSERT INTO LifoEsistenze (CaId, DEsi, QtLifo) VALUES (2, 20251231, 25)")
        Run("MailErroriLifo")
        Dim Mails = Received()
        Assert.Equal(2, Mails.Count)
        Assert.Single(Mails, Function(M) M.Body.Contains("DDT-881") AndAlso M.Body.Contains("Prezzi acquisto a zero/negativi") AndAlso Not M.Body.Contains("Dado M8"))
        Assert.Single(Mails, Function(M) M.Body.Contains("Dado M8") AndAlso M.Body.Contains("Esistenza LIFO/FIFO"))
    End Sub

    <Fact>
    Public Sub LotsNearTheirExpiryOnceThePlanIsDue()
        ' This row names its own SMTP user. The [DATA] in the subject becomes today as dd/MM/yyyy.
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailSmtpUser, MailTo, MailObj, MailMsg) VALUES (14, 'SRV', 'qualita@ditta.it', 'Lotti in scadenza al [DATA]', '')")
        m_Sql.Execute(Db, "INSERT INTO Articoli (Ca, CaId, DesArt, GgPreScadenza) VALUES ('LATTE', 1, 'Latte UHT', 10)")
        ' With 10 days of pre-expiry, lot L1, expiring in 4 days, qualifies and L2, in 40 days,
        ' does not.
        m_Sql.Execute(Db, "INSERT INTO Lotti (CaId, YLotto, DScadenza) VALUES (1, 'L1', " & Day(4) & "), (1, 'L2', " & Day(40) & ")")
        m_Sql.Execute(Db, "INSERT INTO Esistenze (JDep, CaId, YLotto, QtEsi) VALUES ('01', 1, 'L1', 12), ('01', 1, 'L2', 5)")
        ' No plan row due: nothing is sent.
        Run("MailLottiInPreScadenza")
        Assert.Empty(Received())
        ' With the due row in place, the second Run sends, and the sink now holds exactly that
        ' message.
        Plan(14)
        Run("MailLottiInPreScadenza")
        Dim Mail = Received().Single()
        Assert.Equal("Lotti in scadenza al " & Now.ToString("dd/MM/yyyy"), Mail.Header("Subject"))
        Assert.Contains("In scadenza", Mail.Body)
        Assert.DoesNotContain("L2", Mail.Body)
    End Sub

    <Fact>
    Public Sub GapsInInvoiceAndProtocolNumbers()
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg) VALUES (16, 'amm@ditta.it', 'Progressivi fatture', '')")
        ' Invoice numbers 1 and 3 leave 2 missing, while protocol numbers 1 and 2 are contiguous.
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, TpConto, JConto, AnnoFat, JSeqFat, YFat, AnnoProt, JSeqProt, YProt) VALUES (1, 'FVE', 'C', 1, 2026, 'F', 1, 2026, 'V', 1), (2, 'FVE', 'C', 1, 2026, 'F', 3, 2026, 'V', 2)")
        Run("MailControlloProgressivoFatturaProtocolloVendita")
        Dim Mail = Received().Single()
        Assert.Contains("Numero fattura", Mail.Body)
        ' The missing number 2 stands alone in a table cell; the pattern tolerates attributes and
        ' whitespace.
        Assert.Matches("<td[^>]*>\s*2\s*</td>", Mail.Body)
    End Sub

    <Fact>
    Public Sub SalesBelowPurchasePriceAndTheMarkVariant()
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg) VALUES (17, 'vendite@ditta.it', 'Venduto anomalo', '')")
        Plan(17)
        ' Riga 2 adds a second due plan row for the same service; the job runs twice below.
        Plan(17, 2)
        ' Article 1 has an average purchase price of 1 and a last price of 1.2; article 2 has 1
        ' for both.
        m_Sql.Execute(Db, "INSERT INTO Articoli (Ca, CaId, DesArt, Um, Marca, PzMedAcq, PzUltAcq, PzListino) VALUES ('VITE-8', 1, 'Vite M8', 'PZ', 'ACM', 1, 1.2, 2), ('DADO-8', 2, 'Dado M8', 'PZ', 'ACM', 1, 1, 1)")
        m_Sql.Execute(Db, "INSERT INTO TabDes (TpTab, JTab, DesTab) VALUES ('MAR', 'ACM', 'Acme')")
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc, TpConto, JConto, DDoc) VALUES (1, 'DDT', 2026, 'D', '77', 'C', 1, " & m_Today & ")")
        ' Article 1 sold at 1.1 is below its last purchase price of 1.2 and is reported. Article 2
        ' sold at 1.5 is above its purchase prices and is not.
        m_Sql.Execute(Db, "INSERT INTO DocRig (DocId, Riga, CaId, DesArt, Um, Qt, PzNetto) VALUES (1, 1, 1, 'Vite M8', 'PZ', 10, 1.1), (1, 2, 2, 'Dado M8', 'PZ', 10, 1.5)")
        Run("MailControlloVendutoAnomalo")
        ' TpPersPrg 'MARK' switches the second run to the variant with a Brand column holding the
        ' brand description instead of the list price.
        m_Sql.Execute(Db, "UPDATE ParamGen SET TpPersPrg = 'MARK'")
        Run("MailControlloVendutoAnomalo")
        Dim Mails = Received()
        Assert.Equal(2, Mails.Count)
        Assert.All(Mails, Sub(M) Assert.Contains("2026/D/77", M.Body))
        Assert.All(Mails, Sub(M) Assert.DoesNotContain("Dado M8", M.Body))
        Assert.Single(Mails, Function(M) M.Body.Contains("Prezzo listino") AndAlso Not M.Body.Contains("Brand"))
        Assert.Single(Mails, Function(M) M.Body.Contains("Brand") AndAlso M.Body.Contains("Acme") AndAlso Not M.Body.Contains("Prezzo listino"))
    End Sub

    <Fact>
    Public Sub TodaysAccessesToTheErp()
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg) VALUES (2, 'it@ditta.it', 'Accessi Plus', 'Accessi del [DATA]')")
        Plan(2)
        ' The company row with GoPlusService 1 links code 01 to the Ditta database in the shared
        ' tables.
        m_Sql.Execute("Plus", "INSERT INTO Aziende (Azienda, RagSoc, NomeDb, GoPlusService) VALUES ('01', 'Ditta Spa', 'Ditta', 1)")
        m_Sql.Execute("Plus", "INSERT INTO Utenti (Utente, DesUtente) VALUES ('mrossi', 'Mario Rossi')")
        ' Only today's access counts, so yesterday's menu must not appear.
        m_Sql.Execute("Plus", "INSERT INTO UtentiAccessi (Utente, Azienda, DAccesso, OraAccesso, DesMenu) VALUES ('mrossi', '01', " & m_Today & ", 83000, 'Fatturazione'), ('mrossi', '01', " & Day(-1) & ", 90000, 'Magazzino')")
        Run("MailAccessiPlus")
        Dim Mail = Received().Single()
        Assert.Contains("Mario Rossi", Mail.Body)
        Assert.Contains("Fatturazione", Mail.Body)
        Assert.DoesNotContain("Magazzino", Mail.Body)
    End Sub

    <Fact>
    Public Sub TodaysWebPortalVisits()
        ' This report takes its recipient and subject from ParamWeb rather than MailService, yet
        ' it still needs the due plan row for service 3.
        m_Sql.Execute(Db, "INSERT INTO ParamWeb (ReportMailTo, ReportMailObj) VALUES ('web@ditta.it', 'Accessi web del [DATA]')")
        Plan(3)
        ' One visit today by customer 1; the body shows the customer's name from CliFor and the
        ' visitor's IP.
        m_Sql.Execute(Db, "INSERT INTO CliForWebStat (TpConto, JConto, DAccesso, OraAccesso, UserIp, NRicArt) VALUES ('C', 1, " & m_Today & ", '10:15', '192.0.2.7', 4)")
        Run("MailAccessiPlusWeb")
        Dim Mail = Received().Single()
        Assert.Equal("Accessi web del " & Now.ToString("dd/MM/yyyy"), Mail.Header("Subject"))
        Assert.Contains("Rossi Srl", Mail.Body)
        Assert.Contains("192.0.2.7", Mail.Body)
    End Sub

    <Fact>
    Public Sub TodaysActivitiesWhenThereAreClockings()
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg) VALUES (18, 'hr@ditta.it', 'Attivita del [DATA]', '')")
        Plan(18)
        Plan(18, 2)
        ' MR reports to CB, and the body is expected to show the responsible's name.
        m_Sql.Execute(Db, "INSERT INTO Dipendenti (JTab, DesTab, JResponsabile) VALUES ('MR', 'Mario Rossi', 'CB'), ('CB', 'Carla Bianchi', '')")
        m_Sql.Execute(Db, "INSERT INTO Commesse (CommessaId, AnnoCommessa, JSeqCommessa, YCommessa, DesCommessa) VALUES (1, 2026, 'C', 4, 'Impianto Alfa')")
        ' TAttivita 730 is expected in the body as " 7:30".
        m_Sql.Execute(Db, "INSERT INTO TimeAttivita (JDipendente, DReg, CommessaId, TAttivita) VALUES ('MR', " & m_Today & ", 1, 730)")
        ' No clocking today: no mail.
        Run("MailTimeAttivita")
        Assert.Empty(Received())
        ' A single entry clocking today is enough for the second Run to send.
        m_Sql.Execute(Db, "INSERT INTO TimeTimbrature (JDipendente, DReg, TReg, TpTimbratura) VALUES ('MR', " & m_Today & ", 800, 'E')")
        Run("MailTimeAttivita")
        Dim Mail = Received().Single()
        Assert.Contains("Carla Bianchi", Mail.Body)
        Assert.Contains("Impianto Alfa", Mail.Body)
        Assert.Contains(" 7:30", Mail.Body)
    End Sub

    <Fact>
    Public Sub AttendanceOfTheDayWithTotals()
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg) VALUES (19, 'hr@ditta.it', 'Presenze del [DATA]', '')")
        Plan(19)
        m_Sql.Execute(Db, "INSERT INTO Dipendenti (JTab, DesTab) VALUES ('MR', 'Mario Rossi'), ('LV', 'Luca Verdi')")
        ' MR clocks in at 800 and out at 1630, giving 08:30. LV has a single clocking, which the
        ' report flags as odd.
        m_Sql.Execute(Db, "INSERT INTO TimeTimbrature (JDipendente, DReg, TReg, TpTimbratura) VALUES ('MR', " & m_Today & ", 800, 'E'), ('MR', " & m_Today & ", 1630, 'U'), ('LV', " & m_Today & ", 900, 'E')")
        Run("MailTimePresenze")
        Dim Mail = Received().Single()
        Assert.Contains("Mario Rossi", Mail.Body)
        Assert.Contains("08:30", Mail.Body)
        Assert.Contains("Timbrature dispari", Mail.Body)
        ' The totals row is recognized by its CSS class.
        Assert.Contains("reportrowtot", Mail.Body)
        ' The job leaves TimeElabora empty after reporting.
        Assert.Empty(m_Sql.Query(Db, "SELECT * FROM TimeElabora").Rows)
    End Sub

    <Fact>
    Public Sub NegativeStocksOfTheDay()
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg) VALUES (21, 'magazzino@ditta.it', 'Esistenze negative al [DATA]', '')")
        Plan(21)
        m_Sql.Execute(Db, "INSERT INTO Articoli (Ca, CaId, DesArt, Um) VALUES ('VITE-8', 1, 'Vite M8', 'PZ'), ('DADO-8', 2, 'Dado M8', 'PZ')")
        m_Sql.Execute(Db, "INSERT INTO Depositi (JDep, DesDep) VALUES ('01', 'Sede')")
        ' Article 1 at −4 is negative and listed with its depot's description; article 2 at 6 is
        ' not.
        m_Sql.Execute(Db, "INSERT INTO Esistenze (JDep, CaId, QtEsi) VALUES ('01', 1, -4), ('01', 2, 6)")
        Run("MailEsistenzeNegativeGiornaliere")
        Dim Mail = Received().Single()
        Assert.Contains("Vite M8", Mail.Body)
        Assert.Contains("Sede", Mail.Body)
        Assert.DoesNotContain("Dado M8", Mail.Body)
    End Sub

    <Fact>
    Public Sub UnderMinimumStockToThePlanRowRecipients()
        ' This row's address must not receive: recipient, subject and text come from the plan row
        ' inserted next.
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo) VALUES (29, 'non-usato@ditta.it')")
        m_Sql.Execute(Db, "INSERT INTO MailServicePlan (ServiceId, Riga, TExec, DLastExec, MailTo, MailObj, MailMsg) VALUES (29, 1, 0, 0, 'acquisti@ditta.it', 'Sotto scorta al [DATA]', '')")
        m_Sql.Execute(Db, "INSERT INTO Articoli (Ca, CaId, DesArt, Um, ScortaMin) VALUES ('VITE-8', 1, 'Vite M8', 'PZ', 50), ('DADO-8', 2, 'Dado M8', 'PZ', 5)")
        ' Article 1 has 20 in stock, under its minimum of 50, and is listed even with 100 on
        ' order. Article 2, at 6 over 5, is not.
        m_Sql.Execute(Db, "INSERT INTO ArticoliContGen (JDep, CaId, QtEsi, QtOrd) VALUES ('01', 1, 20, 100), ('01', 2, 6, 0)")
        Run("MailSottoScorta")
        Dim Mail = Received().Single()
        Assert.Equal("acquisti@ditta.it", Mail.Header("To"))
        Assert.Contains("Vite M8", Mail.Body)
        Assert.DoesNotContain("Dado M8", Mail.Body)
    End Sub

    <Fact>
    Public Sub ElectronicInvoicesNotSentOrRejected()
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailSmtpUser, MailTo, MailObj, MailMsg) VALUES (30, 'SRV', 'amm@ditta.it', 'Fatturazione elettronica', '')")
        Plan(30)
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, TpConto, JConto, AnnoFat, JSeqFat, YFat) VALUES (1, 'FVE', 'C', 1, 2026, 'F', 1), (2, 'FVE', 'C', 1, 2026, 'F', 2)")
        ' Invoice 1 has no FattureTx row and reads as not transmitted. Invoice 2's Stato −1 reads
        ' as rejected.
        m_Sql.Execute(Db, "INSERT INTO FattureTx (DocId, AnnoFat, JSeqFat, YFat, Stato) VALUES (2, 2026, 'F', '2', -1)")
        Run("MailControlloFatturazioneElettronica")
        Dim Mail = Received().Single()
        Assert.Contains("Fattura 2026/F/1", Mail.Body)
        Assert.Contains("non trasmessa", Mail.Body)
        Assert.Contains("scartata", Mail.Body)
    End Sub

    <Fact>
    Public Sub ProgramErrorsAfterCheck09OfGoPlusServiceApp()
        ' Check09 1 adds the checks run by GoPlusServiceApp; Utente selects whose program errors
        ' are listed.
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg, Utente, Check09) VALUES (20, 'it@ditta.it', 'Errori programma al [DATA]', '', 'mrossi', 1)")
        Plan(20)
        m_Sql.Execute("Plus", "INSERT INTO Aziende (Azienda, RagSoc, NomeDb, GoPlusService) VALUES ('01', 'Ditta Spa', 'Ditta', 1)")
        ' Today's program error, expected in the body as user - description.
        m_Sql.Execute(Db, "INSERT INTO ErroriProgramma (DErrore, Utente, DesErrore) VALUES (" & m_Today & ", 'mrossi', 'Divisione per zero in stampa fattura')")
        ' A DDT header without lines, which the check reports as a document without rows.
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, Anno, JSeqDoc, YDoc) VALUES (1, 'DDT', 2026, 'D', '9')")
        ' The service starts GoPlusServiceApp.exe from its own folder (the current one under Mono).
        Dim AppDir As String = NewTempDir()
        ' The executable deployed next to the test assembly is copied into a fresh folder that
        ' becomes the current directory.
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(MailReportsTests).Assembly.Location), "GoPlusServiceApp.exe"), Path.Combine(AppDir, "GoPlusServiceApp.exe"))
        ' Marks the copy executable so it can be started on Unix; WaitForExit finishes this before
        ' the Run.
        Process.Start("chmod", "+x """ & Path.Combine(AppDir, "GoPlusServiceApp.exe") & """").WaitForExit()
        Dim Current As String = Environment.CurrentDirectory
        ' Changed only for the Run and restored in Finally even when the job throws.
        Environment.CurrentDirectory = AppDir
        Try
            Run("MailErroriProgramma")
        Finally
            Environment.CurrentDirectory = Current
        End Try
        Dim Mail = Received().Single()
        Assert.Equal("Errori programma al " & Now.ToString("dd/MM/yyyy"), Mail.Header("Subject"))
        Assert.Contains("mrossi - Divisione per zero in stampa fattura", Mail.Body)
        Assert.Contains("Documento DDT 2026/D/9 senza righe", Mail.Body)
        ' CheckErrors is left empty after mailing.
        Assert.Empty(m_Sql.Query(Db, "SELECT * FROM CheckErrors").Rows)
    End Sub

    <Fact>
    Public Sub SalesStatisticsWithTheirWorkbooks()
        ' Services 24 to 28 share one recipient and have empty texts; each gets a due plan row
        ' below.
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailSmtpUser, MailTo, MailObj, MailMsg) VALUES (24, 'SRV', 'direzione@ditta.it', '', ''), (25, 'SRV', 'direzione@ditta.it', '', ''), (26, 'SRV', 'direzione@ditta.it', '', ''), (27, 'SRV', 'direzione@ditta.it', '', ''), (28, 'SRV', 'direzione@ditta.it', '', '')")
        For Id As Short = 24 To 28
            Plan(Id)
        Next
        m_Sql.Execute(Db, "INSERT INTO Articoli (Ca, CaId, DesArt, Reparto, JClasse, JGruppo) VALUES ('MOLA', 1, 'Mola', 1, 'UT', 'G1'), ('DISCO', 2, 'Disco', 1, 'AB', 'G1')")
        m_Sql.Execute(Db, "INSERT INTO TabDes (TpTab, JTab, DesTab) VALUES ('GRU', 'G1', 'Mole diamantate')")
        ' Invoice 1 is dated today and invoice 2 a year earlier: subtracting 10000 from the
        ' yyyyMMdd value lowers only the year.
        m_Sql.Execute(Db, "INSERT INTO DocTes (DocId, TpDoc, TpConto, JConto, JAgente, DDoc, YFat) VALUES (1, 'FVE', 'C', 1, 7, " & m_Today & ", 1), (2, 'FVE', 'C', 1, 7, " & (m_Today - 10000) & ", 5)")
        ' For customer 1, this year is 3 × 100 = 300 and last year is 2 × 90 + 4 × 0 = 180.
        m_Sql.Execute(Db, "INSERT INTO DocRig (DocId, Riga, CaId, Qt, PzNetto) VALUES (1, 1, 1, 3, 100), (2, 1, 1, 2, 90), (2, 2, 2, 4, 0)")
        Run("MailPrisaViaReport")
        Dim Mails = Received()
        ' Five services produce eight mails, each with exactly one workbook.
        Assert.Equal(8, Mails.Count)
        Assert.All(Mails, Sub(M) Assert.Equal(1, M.Attachments.Count))
        Assert.Contains(Mails, Function(M) M.Header("Subject").StartsWith("YTD per cliente/reparto a valore - Anno " & Now.Year))
        ' The distinct attachment names containing Clienti, sorted, must start with these three.
        Assert.Equal({"AnalisiFatturatoAnnualeClienti.xlsx", "FatturatoAnnualeClientiValore.xlsx", "FatturatoAnnualeClientiVolume.xlsx"}, Mails.SelectMany(Function(M) M.Attachments).Where(Function(A) A.Contains("Clienti")).Distinct().OrderBy(Function(A) A).Take(3).ToArray())
        ' StatGU is emptied after the reports.
        Assert.Empty(m_Sql.Query(Db, "SELECT * FROM StatGU").Rows)
        ' The value workbook: the customer with this year's 300 against last year's 180.
        Dim Book As Byte() = Mails.Single(Function(M) M.Attachments.Contains("FatturatoAnnualeClientiValore.xlsx")).Files("FatturatoAnnualeClientiValore.xlsx")
        Using Stream As New MemoryStream(Book), Doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(Stream, False)
            ' Cell text may be inline or in the shared string table, so both are searched.
            Dim Text As String = Doc.WorkbookPart.WorksheetParts.First().Worksheet.InnerText & If(Doc.WorkbookPart.SharedStringTablePart Is Nothing, "", Doc.WorkbookPart.SharedStringTablePart.SharedStringTable.InnerText)
            Assert.Contains("Rossi Srl", Text)
            Assert.Contains("300", Text)
            Assert.Contains("180", Text)
        End Using
        ' Report 27: each month closes with the sheet total of its two classes, which the % Incidenza divides by.
        For Each Name As String In {"AnalisiFatturatoIreneVolume.xlsx", "AnalisiFatturatoIreneValore.xlsx"}
            Using Stream As New MemoryStream(Mails.Single(Function(M) M.Attachments.Contains(Name)).Files(Name)), Doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(Stream, False)
                Dim Sheet As String = Doc.WorkbookPart.WorksheetParts.First().Worksheet.InnerText
                ' The month total sums rows 4 and 6. The incidence divides row 3 by the total in
                ' row 7, with IFERROR giving 0 when the division fails.
                Assert.Contains("C4+C6", Sheet)
                Assert.Contains("IFERROR((C3/C7)*100,0)", Sheet)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ReportsGoOutFromTheServiceDispatch()
        ' The dispatch scans the companies with GoPlusService 1; this is the only one.
        m_Sql.Execute("Plus", "INSERT INTO Aziende (Azienda, RagSoc, Iso, PartitaIva, CodFiscale, NomeDb, GoPlusService) VALUES ('01', 'Ditta Spa', 'IT', '', '', 'Ditta', 1)")
        m_Sql.Execute(Db, "DELETE FROM TipiAllegati")
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg, MailGg) VALUES (10, 'listini@ditta.it', 'Listini in scadenza', 'Al [DATA]', 7)")
        m_Sql.Execute(Db, "INSERT INTO Articoli (Ca, CaId, DesArt) VALUES ('VITE-8', 1, 'Vite M8')")
        m_Sql.Execute(Db, "INSERT INTO ListiniOfferte (CaId, DScadenza) VALUES (1, " & Day(6) & ")")
        ' OnStart reads these parameters instead of using the fields set in the constructor.
        SqlStandIn.SetParameter("DirProgrammi", m_Dir)
        SqlStandIn.SetParameter("GoPlusServiceDebug", "1")
        SqlStandIn.SetParameter("GoPlusServiceScanTime", 3600)
        Dim Service As Type = GetType(Global.GoPlusService.GoPlusService)
        ' Counting the existing messages lets the wait look only at those logged after OnStart.
        Dim Before As Integer = EventLogMessages().Count
        ' OnStart is non-public, so it is invoked by reflection with an empty argument array.
        Service.GetMethod("OnStart", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, New Object() {New String() {}})
        Try
            Dim Deadline As DateTime = Now.AddSeconds(60)
            ' The scan ends with MailErroriProgramma and MailPrisaViaReport.
            While Not EventLogMessages().Skip(Before).Contains("MailErroriProgramma (Ditta) - Start") AndAlso Now < Deadline
                Threading.Thread.Sleep(200)
            End While
            ' One more second lets the last jobs finish before OnStop.
            Threading.Thread.Sleep(1000)
        Finally
            ' Stops the service even when the wait throws.
            Service.GetMethod("OnStop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, Nothing)
        End Try
        ' Only the price list report has data, so the whole scan sends one mail.
        Dim Mail = Received().Single()
        Assert.Equal("listini@ditta.it", Mail.Header("To"))
        Assert.Contains("Vite M8", Mail.Body)
    End Sub

    <Fact>
    Public Sub NoRowsNoMail()
        ' The service row exists but there are no ListiniOfferte rows, so the job sends nothing.
        m_Sql.Execute(Db, "INSERT INTO MailService (ServiceId, MailTo, MailObj, MailMsg, MailGg) VALUES (10, 'listini@ditta.it', 'Listini in scadenza', '', 7)")
        Run("MailListiniOffertaInScadenza")
        Assert.Empty(Received())
    End Sub

    ' ---- helpers ----

    ''' <summary>Runs a job Sub for the company as EseguiServizi does.</summary>
    Private Sub Run(Job As String, ParamArray Args As Object())
        ' Built with this test's database, folder and connection string, so the job works on the
        ' seeded data and sends to the sink.
        Dim Azienda As New GoAzienda("01", "Ditta Spa", "IT", "01234567890", "01234567890", Db, m_Dir, m_Sql.ConnectionString, 900, True)
        ' Messages already logged are skipped, so only those of this job count.
        Dim Before As Integer = EventLogMessages().Count
        ' Finds the non-public instance Sub by name and passes the GoAzienda first, then any extra
        ' arguments. An exception inside the job surfaces as a TargetInvocationException and fails
        ' the test.
        GetType(Global.GoPlusService.GoPlusService).GetMethod(Job, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m_Service, New Object() {Azienda}.Concat(Args).ToArray())
        Dim Errors = EventLogMessages().Skip(Before).Where(Function(M) M.Contains("Errore")).ToList()
        ' Any new message containing "Errore" fails the test, with those messages joined as the
        ' failure text.
        Assert.True(Errors.Count = 0, String.Join(vbLf, Errors))
    End Sub

    ''' <summary>A plan row of the service due now (TExec 0, never run).</summary>
    Private Sub Plan(ServiceId As Short, Optional Riga As Short = 1)
        ' Riga tells apart several plan rows of one service, as Plan(17, 2) shows.
        m_Sql.Execute(Db, "INSERT INTO MailServicePlan (ServiceId, Riga, TExec, DLastExec) VALUES (" & ServiceId & ", " & Riga & ", 0, 0)")
    End Sub

    Private Function Day(Offset As Integer) As Integer
        Dim D As Date = Now.AddDays(Offset)
        ' Encodes as year × 10000 + month × 100 + day. AddDays carries across month and year ends,
        ' so day 31 of month 12 plus 1 becomes month 1, day 1 of the next year. Negative offsets
        ' give past dates.
        Return D.Year * 10000 + D.Month * 100 + D.Day
    End Function

    Private Sub SetField(Name As String, Value As Object)
        ' GetField returns Nothing for an unknown name, so SetValue throws and a renamed field
        ' fails the constructor.
        GetType(Global.GoPlusService.GoPlusService).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(m_Service, Value)
    End Sub

    ''' <summary>A received mail: its headers and its decoded text parts (HTML body, attachment names).</summary>
    Private Class Mail
        ''' <summary>
        ''' The raw header block, up to the first blank line.
        ''' </summary>
        Public Headers As String
        Public Body As String = ""
        ''' <summary>
        ''' Attachment names in order.
        ''' </summary>
        Public Attachments As New List(Of String)
        ''' <summary>
        ''' Decoded bytes per attachment name; a repeated name keeps the last part's bytes.
        ''' </summary>
        Public Files As New Dictionary(Of String, Byte())
        Public Function Header(Name As String) As String
            ' Matches the header at a line start, case-insensitively, capturing the value plus any
            ' folded lines that begin with a space or tab.
            Dim M As Match = Regex.Match(Headers, "^" & Name & ":\s*(.*(?:\r?\n[ \t].*)*)", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            ' Unfolds continuation lines into single spaces; a missing header yields an empty
            ' string.
            Return Regex.Replace(M.Groups(1).Value, "\r?\n[ \t]", " ").Trim()
        End Function
    End Class

    Private Function Received() As List(Of Mail)
        ' Parses every message the sink holds at call time, so repeated calls return earlier mails
        ' again.
        Return m_Smtp.Messages().Select(Function(Raw) Parse(Raw)).ToList()
    End Function

    Private Shared Function Parse(Raw As String) As Mail
        Dim Result As New Mail
        ' Headers end at the first LF LF; without one, the whole message counts as headers.
        Dim Split As Integer = Raw.IndexOf(vbLf & vbLf) : If Split < 0 Then Split = Raw.Length
        Result.Headers = Raw.Substring(0, Split)
        ' The boundary comes from the Content-Type, quoted or not.
        Dim Boundary As Match = Regex.Match(Result.Headers, "boundary=""?([^"";\r\n]+)", RegexOptions.IgnoreCase)
        Dim Parts As IEnumerable(Of String) = {Raw}
        ' Splitting on --boundary leaves the headers before the first delimiter as piece 0, which
        ' Skip(1) drops. Without a boundary, the whole message is one part.
        If Boundary.Success Then Parts = Regex.Split(Raw, "--" & Regex.Escape(Boundary.Groups(1).Value)).Skip(1)
        For Each Part As String In Parts
            ' The closing piece after the final delimiter has no blank line and is skipped.
            Dim P As Integer = Part.IndexOf(vbLf & vbLf) : If P < 0 Then Continue For
            ' P + 2 skips the two LF characters.
            Dim Head As String = Part.Substring(0, P), Text As String = Part.Substring(P + 2)
            Dim Name As Match = Regex.Match(Head, "name=""?([^"";\r\n]+)", RegexOptions.IgnoreCase)
            If Name.Success Then
                Result.Attachments.Add(Name.Groups(1).Value)
                ' A part with a name is an attachment. Its base64 text, up to the next "--", is
                ' decoded after removing whitespace.
                Result.Files(Name.Groups(1).Value) = Convert.FromBase64String(Regex.Replace(Text.Split({"--"}, StringSplitOptions.None)(0), "\s", ""))
            ElseIf Head.IndexOf("base64", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' An unnamed base64 part is decoded as UTF-8 and appended to Body.
                Result.Body &= Encoding.UTF8.GetString(Convert.FromBase64String(Regex.Replace(Text.Split({"--"}, StringSplitOptions.None)(0), "\s", "")))
            ElseIf Head.IndexOf("quoted-printable", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim Bytes As New List(Of Byte)
                ' Removes soft line breaks, = followed by CRLF or LF, before decoding.
                Dim Qp As String = Regex.Replace(Text, "=\r?\n", "")
                Dim I As Integer = 0
                While I < Qp.Length
                    ' =XX with two hex digits becomes one byte; I + 2 < Length keeps the Substring
                    ' in range.
                    If Qp(I) = "="c AndAlso I + 2 < Qp.Length AndAlso Uri.IsHexDigit(Qp(I + 1)) AndAlso Uri.IsHexDigit(Qp(I + 2)) Then
                        Bytes.Add(Convert.ToByte(Qp.Substring(I + 1, 2), 16)) : I += 3
                    Else
                        ' Any other character is added as its UTF-8 bytes, so literal text and
                        ' decoded bytes share one list.
                        Bytes.AddRange(Encoding.UTF8.GetBytes(Qp(I))) : I += 1
                    End If
                End While
                ' Decoding only after all bytes are collected keeps a character spread over
                ' several =XX pairs whole.
                Result.Body &= Encoding.UTF8.GetString(Bytes.ToArray())
            ElseIf Not Boundary.Success OrElse Head.Contains("text/") Then
                Result.Body &= Text
            End If
        Next
        Return Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Both objects come from the field initializers; xUnit calls Dispose after each test.
        m_Sql.Dispose()
        m_Smtp.Dispose()
    End Sub
End Class
