Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports SoltaTro

' frmMain's Rigenera writes the missing invoice PDFs of a date range (GoPlusPrintApp stand-in).
Public Class FrmMainTests
    Implements IDisposable

    Private ReadOnly m_Sql As New SqlStandIn()
    Private ReadOnly m_Dir As String = NewTempDir()
    ''' <summary>
    ''' Captures the thread's culture before the constructor replaces it, so Dispose can put it back
    ''' for later tests on the same thread.
    ''' </summary>
    Private ReadOnly m_Culture As CultureInfo = Thread.CurrentThread.CurrentCulture

    Public Sub New()
        ' As when started from its folder (README): GoPlusPrintApp.exe is found beside the program.
        Environment.CurrentDirectory = Path.GetDirectoryName(GetType(FrmMain).Assembly.Location)
        ' Under Italian culture, the registry dates "01/03/2026" and "31/03/2026" read day first,
        ' giving 1 to 31 March 2026 as the range.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        SqlStandIn.SetParameter("DirProgrammi", m_Dir)
        For Each Item In {("CodAzienda", "AZ1"), ("NomeDb", "AZ1"), ("DFatIni", "01/03/2026"), ("DFatFin", "31/03/2026")}
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\SoltaTro", Item.Item1, Item.Item2)
        Next
        ' Seeds four FV invoices of sequence A. Invoice 10 (10 March, Rossi, 'S') is in range and
        ' has no PDF yet. Invoice 11 is dated 15 April, outside the range. Invoice 12 is in March
        ' but belongs to Bianchi, whose TpAllegatoXmlPA is 'N'. Invoice 13 gets its file before
        ' the click.
        m_Sql.Execute("AZ1", "INSERT INTO ParamFat (UtentePdf, PrinterPdf, PathTx) VALUES ('ADM', 'PDF', '" & Path.Combine(m_Dir, "Tx") & "');" &
            "INSERT INTO DocTes (DocId, TpDoc, JSeqDoc) VALUES (10, 'FV', 'A'), (11, 'FV', 'A'), (12, 'FV', 'A'), (13, 'FV', 'A');" &
            "INSERT INTO Sequenze (TpSeq, JSeq, FileFrsFatPA) VALUES ('FV', 'A', 'FATTURA');" &
            "INSERT INTO CliFor (TpConto, JConto, RagSoc, TpAllegatoXmlPA, MailToPA, TpMailAttachPA) VALUES ('C', 1, 'Rossi', 'S', '', ''), ('C', 2, 'Bianchi', 'N', '', '');" &
            "INSERT INTO FattureTx (DocId, TpConto, JConto, YFat, DFat, NomeFlusso) VALUES " &
            "(10, 'C', 1, '15', 20260310, 'IT01234567890_00010'), (11, 'C', 1, '16', 20260415, 'IT01234567890_00011')," &
            "(12, 'C', 2, '17', 20260312, 'IT01234567890_00012'), (13, 'C', 1, '18', 20260331, 'IT01234567890_00013')")
    End Sub

    ''' <summary>
    ''' Builds the expected path PathTx\2026\month\NomeFlusso.pdf. For example, Pdf("03",
    ''' "IT01234567890_00010") gives m_Dir\Tx\2026\03\IT01234567890_00010.pdf.
    ''' </summary>
    Private Function Pdf(Mese As String, NomeFlusso As String) As String
        Return Path.Combine(m_Dir, "Tx", "2026", Mese, NomeFlusso & ".pdf")
    End Function

    <Fact>
    Public Sub RigeneraWritesTheMissingPdfsOfTheRange()
        Directory.CreateDirectory(Path.Combine(m_Dir, "Tx", "2026", "03"))
        ' The existing file for invoice 13 must still read "esistente" afterwards, so an already
        ' present PDF is left as it is.
        File.WriteAllText(Pdf("03", "IT01234567890_00013"), "esistente")
        Dim Boxes As New MessageBoxes()
        Using Form As New FrmMain()
            Form.Show()
            ' Controls.Find searches the whole control tree by name, and indexing (0) throws if no
            ' control with that name is found.
            Boxes.Run(Sub() CType(Form.Controls.Find("btnRigenera", True)(0), Button).PerformClick())
        End Using

        ' The question shows the company and database codes set in the registry, both AZ1 here.
        Assert.Equal({"Rigenerazione fatture PDF (AZ1-AZ1) ?", "Rigenerazione fatture PDF terminata"}, Boxes.Texts)
        Assert.StartsWith("%PDF", File.ReadAllText(Pdf("03", "IT01234567890_00010")))
        Assert.Contains("Documento 10", File.ReadAllText(Pdf("03", "IT01234567890_00010")))
        Assert.False(File.Exists(Pdf("04", "IT01234567890_00011")))
        Assert.False(File.Exists(Pdf("03", "IT01234567890_00012")))
        Assert.Equal("esistente", File.ReadAllText(Pdf("03", "IT01234567890_00013")))
    End Sub

    <Fact>
    Public Sub RigeneraTakesTheRangeFromThePickersInAnotherCulture()
        ' en-US parses dates month first, so the range is rewritten as 3/1/2026 to 3/31/2026. That
        ' keeps the same March window, and the same invoices are expected as under Italian
        ' culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        For Each Item In {("DFatIni", "3/1/2026"), ("DFatFin", "3/31/2026")}
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\TelmeRix\SoltaTro", Item.Item1, Item.Item2)
        Next
        Dim Boxes As New MessageBoxes()
        Using Form As New FrmMain()
            Form.Show()
            Boxes.Run(Sub() CType(Form.Controls.Find("btnRigenera", True)(0), Button).PerformClick())
        End Using

        Assert.Equal({"Rigenerazione fatture PDF (AZ1-AZ1) ?", "Rigenerazione fatture PDF terminata"}, Boxes.Texts)
        Assert.StartsWith("%PDF", File.ReadAllText(Pdf("03", "IT01234567890_00010")))
        Assert.False(File.Exists(Pdf("04", "IT01234567890_00011")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Restores the culture captured in m_Culture, then disposes the SQL object created with
        ' the instance.
        Thread.CurrentThread.CurrentCulture = m_Culture
        m_Sql.Dispose()
    End Sub
End Class
