Imports System.IO
Imports System.Windows.Forms
Imports PlusCE

' PlusCE's screens as the program opens them, against the SQL Server
' stand-in seeded with 013_PlusCE/demo.sql and the print server stand-in.
Public Class PlusCETests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of this class for each test, so every test gets its own database,
    ''' print server, log and port, all released in Dispose.
    ''' </summary>
    Private ReadOnly m_Sql As New SqlStandIn()
    ''' <summary>
    ''' The print server started in New writes each request it gets to this file, and tests compare
    ''' its trimmed text.
    ''' </summary>
    Private ReadOnly m_PrintLog As String = Path.Combine(NewTempDir(), "print.log")
    ''' <summary>
    ''' The same port is given to the print server and written into ParamWce.ServerPort, which is
    ''' how the program finds the server.
    ''' </summary>
    Private ReadOnly m_PrintPort As Integer = FreePort()
    Private ReadOnly m_Print As Process
    ''' <summary>
    ''' The program reads PlusCE.xml, the PlusCE?.xml profiles and the VNC folder from this folder,
    ''' so tests write their files here.
    ''' </summary>
    Private ReadOnly m_ExeDir As String = Path.GetDirectoryName(GetType(GoPlusCe).Assembly.Location)

    Public Sub New()
        ' Port and log path are passed as arguments, with the paths quoted so a space in them does
        ' not split an argument.
        m_Print = StartListening(Python, """" & Path.Combine(RepoRoot(), "stubs", "printserver", "printserver.py") & """ " & m_PrintPort & " """ & m_PrintLog & """", m_PrintPort)
        ' The seed runs first because the UPDATE that follows overwrites the seeded ServerPort
        ' with this run's port.
        m_Sql.Execute("AZ01", File.ReadAllText(Path.Combine(RepoRoot(), "013_PlusCE", "demo.sql")))
        m_Sql.Execute("AZ01", "UPDATE ParamWce SET ServerPort = " & m_PrintPort)
        ' Rewritten by each test's constructor, so every test starts as terminal T01 named
        ' "Terminale 1".
        File.WriteAllText(Path.Combine(m_ExeDir, "PlusCE.xml"), Profile("T01", "Terminale 1"))
    End Sub

    ''' <summary>
    ''' The connection string is concatenated as is, and Database=AZ01; is appended to it, so the
    ''' profile points at the seeded company database.
    ''' </summary>
    Private Function Profile(ByVal Id As String, ByVal Name As String) As String
        Return "<PlusCE><TerminalID>" & Id & "</TerminalID><TerminalName>" & Name & "</TerminalName><ConnectionString>" &
               m_Sql.ConnectionString & "Database=AZ01;</ConnectionString></PlusCE>"
    End Function

    Private Function Scalar(ByVal Sql As String) As String
        ' Reads the first column of the first row. A query with no rows, or a NULL value there,
        ' throws and fails the test instead of giving an empty string.
        Return CStr(m_Sql.Query("AZ01", Sql).Rows(0)(0))
    End Function

    ''' <summary>Runs the program's Sub Main as the screens come (see WithScreens).</summary>
    Private Shared Function RunMain(ByVal ParamArray Steps() As Object) As List(Of String)
        ' Sub Main takes no arguments, hence Invoke(Nothing, Nothing). It runs on the test thread,
        ' so its message loop is what lets the WithScreens timer tick.
        Return WithScreens(Sub() GetType(GoPlusCe).Assembly.EntryPoint.Invoke(Nothing, Nothing), Steps)
    End Function

    ''' <summary>Runs Act and does each step (screen type name, action) on its screen once that
    ''' screen is on top, as a user answers it. Returns the screens met (type: title).</summary>
    Private Shared Function WithScreens(ByVal Act As Action, ByVal ParamArray Steps() As Object) As List(Of String)
        ' Entries look like "fpInpDoc: Bolla di vendita", type name and title taken when the step
        ' starts.
        Dim Seen As New List(Of String)
        ' Screens already answered are kept here so one still visible is not matched again.
        ' fpMenGen is never added (see below), so the menu can take several steps in a row.
        Dim Done As New HashSet(Of Form)
        ' Steps come as flat pairs, a screen type name followed by its action. Each tick reads
        ' Queue(0) and Queue(1) and removes both together.
        Dim Queue As New List(Of Object)(Steps)
        ' With System.Windows.Forms imported, this is the forms timer. It ticks only while the
        ' thread pumps messages, that is while Act sits in a modal dialog, a message loop or
        ' DoEvents.
        Dim Timer As New Timer With {.Interval = 150}
        AddHandler Timer.Tick, Sub()
                                   ' OpenForms lists forms in opening order, so the last visible
                                   ' form not yet handled counts as the one on top.
                                   Dim Top As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible AndAlso Not Done.Contains(f))
                                   ' When the top screen is not the next one expected, the tick
                                   ' just waits. Steps must therefore be listed in the order their
                                   ' screens appear.
                                   If Top Is Nothing OrElse Queue.Count = 0 OrElse Top.GetType().Name <> CStr(Queue(0)) Then Return
                                   ' Steps arrive as Object; the cast to Delegate lets BeginInvoke
                                   ' call the step with the form as its only argument.
                                   Dim Stp As [Delegate] = CType(Queue(1), [Delegate])
                                   Queue.RemoveRange(0, 2)
                                   Seen.Add(Top.GetType().Name & ": " & Top.Text)
                                   If Not TypeOf Top Is fpMenGen Then Done.Add(Top)
                                   ' Run from the message loop, so that a screen the step opens lets the timer tick on.
                                   Top.BeginInvoke(Stp, Top)
                               End Sub
        ' Started before Act, because Act can block in a screen's modal loop until a step answers
        ' that screen.
        Timer.Start()
        Try
            Act()
        Finally
            ' Disposed even when Act throws, so no timer keeps ticking into later tests.
            Timer.Dispose()
        End Try
        ' A step left in the queue means its screen never came to the top.
        Assert.Empty(Queue)
        Return Seen
    End Function

    ''' <summary>The text a program started in the background writes, once it is there.</summary>
    Private Shared Function WrittenBy(ByVal FileName As String) As String
        ' Up to 50 waits of 100 ms, about 5 seconds. If the file is still missing, ReadAllText
        ' throws and fails the test.
        For i As Integer = 1 To 50
            If File.Exists(FileName) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return File.ReadAllText(FileName).Trim()
    End Function

    Private Shared Function Answer(ByVal Button As String) As Action(Of Form)
        ' The button name is parsed into a DialogResult, e.g. "Yes" to DialogResult.Yes. Setting
        ' DialogResult on a modal form closes it with that answer.
        Return Sub(Box) Box.DialogResult = CType([Enum].Parse(GetType(DialogResult), Button), DialogResult)
    End Function

    Private Shared Function Buttons(ByVal Screen As Control) As List(Of Button)
        ' Buttons inside the first Panel are taken if there is one, otherwise those on the screen
        ' itself, in Controls order; tests pick menu entries by these indexes. The CType gives
        ' both If operands the type Control.
        Dim Host As Control = If(CType(Screen.Controls.OfType(Of Panel).FirstOrDefault(), Control), Screen)
        Return Host.Controls.OfType(Of Button).ToList()
    End Function

    Private Shared Function Mask(ByVal Screen As Form) As GoMaskCE.GoMaskCE
        ' The control is looked up by name among the screen's direct controls; the string indexer
        ' returns Nothing when no control has that name.
        Return CType(Screen.Controls("GM"), GoMaskCE.GoMaskCE)
    End Function

    ''' <summary>A key pressed on a field, as the message loop hands it to the control: not at all
    ''' when the control takes it for itself; Enter comes as a character too.</summary>
    Private Shared Sub Press(ByVal Field As Control, ByVal Key As Keys)
        ' &H100 is WM_KEYDOWN. PreProcessControlMessage lets the control and its parents claim the
        ' key first; when they report it processed, KeyDown is not raised, as with a real
        ' keyboard. Reading Handle creates the handle if needed.
        If Field.PreProcessControlMessage(Message.Create(Field.Handle, &H100, New IntPtr(Key), IntPtr.Zero)) = PreProcessControlState.MessageProcessed Then Return
        ' OnKeyDown is protected, so it is reached through reflection; it raises the control's
        ' KeyDown handlers.
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Field, {New KeyEventArgs(Key)})
        ' A real Enter also produces character 13, so KeyPress handlers that react to it run as
        ' well.
        If Key = Keys.Enter Then GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Field, {New KeyPressEventArgs(ChrW(13))})
        ' Lets messages posted by the handlers, such as focus moves or screens they open, run
        ' before the caller goes on.
        Application.DoEvents()
    End Sub

    Private Shared Sub EnterText(ByVal GM As GoMaskCE.GoMaskCE, ByVal Name As String, ByVal Text As String)
        ' Focus moves first and DoEvents lets its handlers finish, so the text is set on the field
        ' as the user would reach it. Enter then triggers the field's checks.
        GM.Focus(Name)
        Application.DoEvents()
        CType(GM.GetControl(Name), Control).Text = Text
        Press(CType(GM.GetControl(Name), Control), Keys.Enter)
    End Sub

    ''' <summary>Picks the first row of a search or list window with Enter, as the user does; a window
    ''' still open then is closed, for the test to go on to its checks.</summary>
    Private Shared Sub PickFirstRow(ByVal Screen As Form)
        ' Where Enter returns the row, the window closes itself. Where it only marks the row, the
        ' window is still visible and is closed here so the test can go on.
        Press(Grid(Screen), Keys.Enter)
        If Screen.Visible Then Screen.Close()
    End Sub

    Private Shared Function Grid(ByVal Screen As Form) As DataGrid
        ' Takes a DataGrid placed directly on the mask, otherwise one on the first page of a
        ' TabControl. First throws when neither exists.
        Return Mask(Screen).Controls.OfType(Of DataGrid).Concat(Mask(Screen).Controls.OfType(Of TabControl).SelectMany(Function(t) t.TabPages(0).Controls.OfType(Of DataGrid))).First()
    End Function

    ' PlusCE?.xml takes in PlusCE.xml as well (Windows matching), so the current profile has its button too.
    <Fact>
    Public Sub ThePickerShowsOneButtonPerProfileAndTheChosenOneBecomesPlusCEXml()
        ' Two more profiles join PlusCE.xml, giving three buttons labelled by TerminalName.
        File.WriteAllText(Path.Combine(m_ExeDir, "PlusCE1.xml"), Profile("T01", "Banco 1"))
        File.WriteAllText(Path.Combine(m_ExeDir, "PlusCE2.xml"), Profile("T01", "Banco 2"))
        Dim Labels As New List(Of String)
        Try
            RunMain("fpSelCnn", Sub(Picker)
                                    Labels.AddRange(Buttons(Picker).Select(Function(b) b.Text))
                                    ' Index 2 is "Banco 2", whose file must end up as PlusCE.xml.
                                    Buttons(Picker)(2).PerformClick()
                                End Sub,
                    "fpMenGen", Sub(Menu) Menu.Close())
        Finally
            File.Delete(Path.Combine(m_ExeDir, "PlusCE1.xml"))
        End Try
        Assert.Equal({"Terminale 1", "Banco 1", "Banco 2"}, Labels)
        Assert.Equal(File.ReadAllText(Path.Combine(m_ExeDir, "PlusCE2.xml")), File.ReadAllText(Path.Combine(m_ExeDir, "PlusCE.xml")))
        File.Delete(Path.Combine(m_ExeDir, "PlusCE2.xml"))
    End Sub

    <Fact>
    Public Sub ANewerVersionIsHandedToWceloadAndTheMenuIsNotShown()
        Dim Updates As String = NewTempDir()
        File.WriteAllText(Path.Combine(Updates, "PlusCE.ver"), "999.000.000.000" & vbCrLf)
        File.WriteAllText(Path.Combine(Updates, "PlusCE.cab"), "cab")
        m_Sql.Execute("AZ01", "UPDATE ParamWce SET TpSoundErrMsg = '1', PathAggiornamenti = '" & Updates & "'")
        Dim WceLog As String = Path.Combine(Updates, "wceload.log")
        ' These variables belong to the test process and stay set for the tests that run after
        ' this one in it.
        Environment.SetEnvironmentVariable("WCELOAD_LOG", WceLog)
        ' The stubs/wceload folder is put first in PATH, so the program starts the wceload found
        ' there.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(RepoRoot(), "stubs", "wceload") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim Texts As New List(Of String)

        ' Only a message box is expected. Answering Yes runs the update, and Main ends without
        ' showing the menu.
        Dim Seen As List(Of String) = RunMain("MessageBoxForm", Sub(Box)
                                                                    Texts.Add(BoxText(Box))
                                                                    Answer("Yes")(Box)
                                                                End Sub)

        Assert.Equal({"E' disponibile una nuova versione del programma - Procedo con l'aggiornamento ?"}, Texts)
        Assert.DoesNotContain(Seen, Function(s) s.StartsWith("fpMenGen"))
        ' T01's recorded version is the running one in the padded form, not the 999 offered.
        Assert.Equal("000.000.000.000", Scalar("SELECT Versione FROM WinCeTerminali WHERE JTab = 'T01'"))
        ' The logged arguments show the cab was taken into the temp folder and handed to wceload
        ' from there with /noaskdest.
        Assert.Equal("/noaskdest " & Path.Combine(Path.GetTempPath(), "PlusCE.cab") & " (cab found)", WrittenBy(WceLog))
    End Sub

    <Fact>
    Public Sub WithoutANewerVersionTheMenuShowsTheTerminalsEntriesAndOpensTheirScreens()
        Dim Entries As New List(Of String)
        Dim Title As String = ""
        ' PocketVNC is looked for in the VNC folder beside the program.
        Directory.CreateDirectory(Path.Combine(m_ExeDir, "VNC"))
        ' Overwrite is True, so a file left by an earlier run does not stop the copy.
        File.Copy(Path.Combine(RepoRoot(), "stubs", "pocketvnc", "PocketVNC.exe"), Path.Combine(m_ExeDir, "VNC", "PocketVNC.exe"), True)
        Dim VncLog As String = Path.Combine(NewTempDir(), "vnc.log")
        Environment.SetEnvironmentVariable("POCKETVNC_LOG", VncLog)
        ' The menu is answered three times: entry 0 opens the sales document screen, which is
        ' closed; entry 6 "Assistenza remota" starts PocketVNC; entry 7 "Esci" ends Main.
        Dim Seen As List(Of String) = RunMain("fpMenGen", Sub(Menu)
                                                              Title = Menu.Text
                                                              Entries.AddRange(Buttons(Menu).Select(Function(b) b.Text))
                                                              Buttons(Menu)(0).PerformClick()
                                                          End Sub,
                                              "fpInpDoc", Sub(Screen) Screen.Close(),
                                              "fpMenGen", Sub(Menu) Buttons(Menu)(6).PerformClick(),
                                              "fpMenGen", Sub(Menu) Buttons(Menu)(7).PerformClick())

        ' The title joins program name, version and terminal id.
        Assert.Equal("Plus 2015 CE - 0.0.0.0 - T01", Title)
        Assert.Equal({"Bolla di vendita", "Rettifica esistenza", "Codifica barcode", "Stampa etichette", "Inventario", "Dati articolo", "Assistenza remota", "Esci"}, Entries)
        Assert.Contains("fpInpDoc: Bolla di vendita", Seen)
        ' PocketVNC is started with /i and the PocketVNC.ini path in the same VNC folder.
        Assert.Equal("started /i " & Path.Combine(m_ExeDir, "VNC", "PocketVNC.ini"), WrittenBy(VncLog))
    End Sub

    <Fact>
    Public Sub ADocumentIsEnteredFromItsOrderConfirmedAndPrinted()
        ' Opened directly with AppId 1 rather than through the menu. Show is not modal, so the
        ' test drives the screen inline.
        Dim Screen As New fpInpDoc()
        Screen.AppId = 1
        Screen.Show()
        Dim GM As GoMaskCE.GoMaskCE = Mask(Screen)

        ' Reference order 7 brings in its account, 1.
        EnterText(GM, "YDocRif", "7")
        Assert.Equal("1", GM.Value("JConto"))
        ' A barcode linked to the item is read as the item.
        EnterText(GM, "Ca", "8001234567890")
        Assert.Equal("VITE6", GM.Value("Ca"))
        EnterText(GM, "Qt", "5")
        CType(GM.GetControl("CmdRigOk"), Button).PerformClick()
        Assert.Equal(1, GM.Value("TotRighe"))
        ' DocId 2 is the new document. Its row holds 5 and points at order row 1.
        Assert.Equal("5|1", Scalar("SELECT CAST(Qt AS INTEGER) || '|' || RigaRifId FROM DocRig WHERE DocId = 2"))
        ' Reference orders (F5): Enter marks the order, Escape leaves the list.
        Dim Left As Boolean
        ' F5 is pressed inside WithScreens because the list blocks until answered. Close is still
        ' called so the helper returns even if Escape did not leave the list.
        WithScreens(Sub() Press(CType(GM.GetControl("Ca"), Control), Keys.F5), "fpDocSel", Sub(List As Form)
                                                                                       Press(Grid(List), Keys.Enter)
                                                                                       Press(Grid(List), Keys.Escape)
                                                                                       Left = Not List.Visible
                                                                                       List.Close()
                                                                                   End Sub)
        Assert.True(Left)
        Assert.Equal("True", Scalar("SELECT Sel FROM WinCeDocSel"))

        ' Order residuals (F4): the order's open rows; the first one picked fills the row.
        GM.Focus("Ca")
        Dim Residuals As New List(Of String)
        WithScreens(Sub() Press(CType(GM.GetControl("Ca"), Control), Keys.F4), "fpDocOrd", Sub(List As Form)
                                                                                       Residuals.Add(CStr(Mask(List).Value("Grid", , , "Ca")))
                                                                                       PickFirstRow(List)
                                                                                   End Sub)
        Assert.Equal({"VITE6"}, Residuals)
        Assert.Equal("VITE6", GM.Value("Ca"))
        ' Order row 1 is for 40: with 15 delivered the next test gets 25, and here the 5 just
        ' entered leaves 35.
        Assert.Equal(35D, CDec(GM.Value("Qt")))
        ' Rows list (F3): the row picked comes back into the row fields to be changed.
        WithScreens(Sub() Press(CType(GM.GetControl("Ca"), Control), Keys.F3), "fpDocRig", Sub(List As Form) PickFirstRow(List))
        ' The first row, Qt 5, comes back with its RigaId set, so saving it rewrites that row
        ' rather than adding one.
        Assert.Equal(5D, CDec(GM.Value("Qt")))
        Assert.NotEqual(0, GM.Value("RigaId"))
        ' Rewritten, the row's new quantity replaces the old one in the order's delivered total.
        EnterText(GM, "Qt", "4")
        CType(GM.GetControl("CmdRigOk"), Button).PerformClick()
        ' 4, not 5 + 4 = 9: the old quantity is taken out of QtEvaso before the new one is added.
        Assert.Equal("4", Scalar("SELECT CAST(QtEvaso AS INTEGER) FROM DocRig WHERE RigaId = 1"))

        GM.Focus("CmdTesOk")
        CType(GM.GetControl("CmdTesOk"), Button).PerformClick()
        Assert.Equal("True", Scalar("SELECT Confermato FROM DocTes WHERE DocId = 2"))
        ' Confirming the document moves stock: 100 at the start, minus the 4 delivered, gives 96.
        Assert.Equal("96", Scalar("SELECT CAST(SUM(QtEsi) AS INTEGER) FROM Esistenze WHERE CaId = 1"))
        ' The print request carries AppId 1 and DocId 2, followed by the server's tab-separated
        ' OK.
        Assert.Equal("WINCEPRINTDOC;AZ1;CE1;1;D;2" & vbTab & "OK", File.ReadAllText(m_PrintLog).Trim())
        ' Posted: the screen starts the next document.
        Assert.Equal(0, GM.Value("DocId"))
        Screen.Close()
    End Sub

    Private Shared Function BoxText(ByVal Box As Form) As String
        ' The message box form keeps its text in the private field msgbox_text, read here by
        ' reflection.
        Return CStr(Box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Box))
    End Function

    <Theory>
    <InlineData("fwTabDes", "TabDes", "JTab", "JTab", "", "PAG", Nothing, Nothing, Nothing, "RB30")>
    <InlineData("fwCliFor", "CliFor", "RagSoc", "JConto", "", "C", "", Nothing, Nothing, "2")>
    <InlineData("fwRecapi", "Recapiti", "RagSoc", "JRecapito", Nothing, "C", "1", "0", Nothing, "1")>
    <InlineData("fwCommes", "Commesse", "YCommessa", "YCommessa", Nothing, "2026", "A", Nothing, Nothing, "1")>
    <InlineData("fwArtico", "Articoli", "Ca", "Ca", Nothing, "MAG", Nothing, Nothing, Nothing, "DADO6")>
    <InlineData("fwInpDoc", "InpDoc", "DDoc", "YDoc", "0", "0", "ORC", "A", "C", "7")>
    <InlineData("fwDepVan", "DepVan", "JVano", "JVano", "A", "MAG", Nothing, Nothing, Nothing, "A01")>
    Public Sub EachSearchWindowFillsItsGridAndReturnsThePickedRow(ByVal Window As String, ByVal Table As String, ByVal Key As String, ByVal ReturnField As String, ByVal Value As Object, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Expected As String)
        Dim PlusCe As New GoPlusCe()
        ' Starts as True, so a False afterwards proves a row was really picked.
        Dim Cancel As Boolean = True
        ' Value reaches SearchGrid from inside the lambda; the check on Value below depends on
        ' SearchGrid writing the picked key back into it.
        WithScreens(Sub() PlusCe.SearchGrid(Table, Key, True, ReturnField, Value, Value1, Value2, Value3, Value4, 0, "", "S", Nothing, Nothing, Cancel),
                    Window, Sub(Screen As Form) PickFirstRow(Screen))
        ' Destroy runs before the asserts, whatever they find.
        PlusCe.Destroy()
        Assert.False(Cancel)
        Assert.Equal(Expected, CStr(Value))
    End Sub

    Private Function NewDocument() As fpInpDoc
        Dim Screen As New fpInpDoc()
        Screen.AppId = 1
        Screen.Show()
        ' Account 2 is entered, so the screen is ready for rows.
        EnterText(Mask(Screen), "JConto", "2")
        Return Screen
    End Function

    <Fact>
    Public Sub AnUnknownItemIsRefusedAndAQuantityAboveTheStockAsksBeforeTheRowIsSaved()
        Dim Screen As fpInpDoc = NewDocument()
        Dim GM As GoMaskCE.GoMaskCE = Mask(Screen)
        Dim Texts As New List(Of String)
        ' The unknown item raises a message; once it is answered, focus stays on Ca.
        WithScreens(Sub() EnterText(GM, "Ca", "NOSUCH"), "MessageBoxForm", Sub(Box As Form)
                                                                             Texts.Add(BoxText(Box))
                                                                             Answer("OK")(Box)
                                                                         End Sub)
        Assert.Equal("Ca", GM.ActiveControl.Name)

        EnterText(GM, "Ca", "DADO6")
        ' 8 is above DADO6's stock, so the program asks. Answering No keeps focus on Qt and saves
        ' no row, as the count below confirms.
        WithScreens(Sub() EnterText(GM, "Qt", "8"), "MessageBoxForm", Sub(Box As Form)
                                                                        Texts.Add(BoxText(Box))
                                                                        Answer("No")(Box)
                                                                    End Sub)
        Assert.Equal("Qt", GM.ActiveControl.Name)
        Assert.Equal({"Articolo non presente", "Giacenza articolo insufficiente - Proseguo ?"}, Texts)
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM DocRig WHERE DocId > 1"))
        ' Within the stock the field is left without a question.
        EnterText(GM, "Qt", "2")
        Assert.Equal("CmdRigOk", GM.ActiveControl.Name)
        Screen.Close()
    End Sub

    <Fact>
    Public Sub ARecalledDocumentIsCancelledWhenTheUserLeavesIt()
        Dim Screen As fpInpDoc = NewDocument()
        Dim GM As GoMaskCE.GoMaskCE = Mask(Screen)
        EnterText(GM, "Ca", "VITE6")
        EnterText(GM, "Qt", "2")
        CType(GM.GetControl("CmdRigOk"), Button).PerformClick()
        ' The title shows insertion mode with the document's type, series and number.
        Assert.Equal("INSERIMENTO DDT/A/1", Screen.Text)
        GM.Focus("CmdTesOk")
        CType(GM.GetControl("CmdTesOk"), Button).PerformClick()

        ' Recall (F3 on the header): the search window lists the documents, the first is loaded.
        GM.Focus("DDoc")
        ' F3 on the date field opens the document search; picking the first row loads it in edit
        ' mode.
        WithScreens(Sub() Press(CType(GM.GetControl("DDoc"), Control), Keys.F3), "fwInpDoc", Sub(Search As Form) PickFirstRow(Search))
        Assert.Equal("MODIFICA DDT/A/1", Screen.Text)
        Dim Texts As New List(Of String)
        ' Leaving a recalled document asks first. Yes closes the screen and deletes the document,
        ' so no DocId above 1 remains.
        WithScreens(Sub() Screen.Close(), "MessageBoxForm", Sub(Box As Form)
                                                                Texts.Add(BoxText(Box))
                                                                Answer("Yes")(Box)
                                                            End Sub)
        Assert.Equal({"Il documento è già stato inserito nel sistema. Sei sicuro di voler uscire ?"}, Texts)
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM DocTes WHERE DocId > 1"))
    End Sub

    <Fact>
    Public Sub AnOrderRowPartlyDeliveredIsPricedOnItsResidualQuantity()
        ' Order row 1 is marked 15 delivered before the screen opens.
        m_Sql.Execute("AZ01", "UPDATE DocRig SET QtEvaso = 15 WHERE RigaId = 1")
        Dim Screen As New fpInpDoc()
        Screen.AppId = 1
        Screen.Show()
        Dim GM As GoMaskCE.GoMaskCE = Mask(Screen)
        EnterText(GM, "YDocRif", "7")
        GM.Focus("Ca")
        WithScreens(Sub() Press(CType(GM.GetControl("Ca"), Control), Keys.F4), "fpDocOrd", Sub(List As Form) PickFirstRow(List))
        Assert.Equal(25D, CDec(GM.Value("Qt")))
        ' 2.5 is 25 pieces at 0.10, VITE6's first list price as read in the item data test.
        Assert.Equal(2.5D, CDec(GM.Value("ATotale")))
        Screen.Close()
    End Sub

    <Fact>
    Public Sub ADocumentThePostingRefusesStaysOnScreenUnprinted()
        Dim Screen As fpInpDoc = NewDocument()
        Dim GM As GoMaskCE.GoMaskCE = Mask(Screen)
        EnterText(GM, "Ca", "VITE6")
        EnterText(GM, "Qt", "2")
        CType(GM.GetControl("CmdRigOk"), Button).PerformClick()
        ' Removed meanwhile, the header cannot be posted: the posting answers an error.
        m_Sql.Execute("AZ01", "DELETE FROM DocTes WHERE DocId = 2")
        Dim Texts As New List(Of String)
        GM.Focus("CmdTesOk")
        WithScreens(Sub() CType(GM.GetControl("CmdTesOk"), Button).PerformClick(), "MessageBoxForm", Sub(Box As Form)
                                                                                                     Texts.Add(BoxText(Box))
                                                                                                     Answer("OK")(Box)
                                                                                                 End Sub)
        Assert.Equal({"Documento non trovato"}, Texts)
        ' The document stays loaded as DocId 2 instead of starting a new one.
        Assert.Equal(2, GM.Value("DocId"))
        ' The log may not exist at all, since nothing was printed in this test; either way it must
        ' hold no request.
        Assert.False(File.Exists(m_PrintLog) AndAlso File.ReadAllText(m_PrintLog).Trim() <> "")
        Screen.Close()
    End Sub

    ''' <summary>Opens a menu screen as the menu does (AppId from demo.sql) and shows it.</summary>
    Private Shared Function Open(Of T As {Form, New})(ByVal AppId As Integer) As T
        ' T only needs a parameterless constructor, so AppId is set late-bound with CallByName.
        ' DoEvents lets Load and its posted messages finish before the test goes on.
        Dim Screen As New T()
        CallByName(Screen, "AppId", CallType.Let, AppId)
        Screen.Show()
        Application.DoEvents()
        Return Screen
    End Function

    ''' <summary>Escape until the screen is left (the item field empty): no message, no field check.</summary>
    Private Shared Sub Leave(ByVal Screen As Form)
        Dim Boxes As New MessageBoxes()
        ' Each Escape runs under MessageBoxes, so any box the screen raises on leaving is recorded
        ' and fails the empty check.
        Boxes.Run(Sub() Press(Mask(Screen).ActiveControl, Keys.Escape))
        ' A second Escape is sent only if the first did not close the screen.
        If Not Screen.IsDisposed Then Boxes.Run(Sub() Press(Mask(Screen).ActiveControl, Keys.Escape))
        Assert.Empty(Boxes.Texts)
        Assert.True(Screen.IsDisposed)
    End Sub

    Private Shared Sub Click(ByVal GM As GoMaskCE.GoMaskCE, ByVal Name As String)
        ' The button gets focus first, so the field being left is handled before the click.
        GM.Focus(Name)
        CType(GM.GetControl(Name), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub AStockCorrectionWritesTheCountedQuantity()
        Dim Screen As fpRetEsi = Open(Of fpRetEsi)(2)
        Dim GM As GoMaskCE.GoMaskCE = Mask(Screen)
        EnterText(GM, "Ca", "VITE6")
        ' The proposed quantity is VITE6's current stock in MAG, 100.
        Assert.Equal(100D, CDec(GM.Value("Qt")))
        EnterText(GM, "Qt", "90")
        Click(GM, "CmdOk")
        Assert.Equal("90", Scalar("SELECT CAST(QtEsi AS INTEGER) FROM Esistenze WHERE JDep = 'MAG' AND CaId = 1"))
        ' The correction log keeps stock before (100), counted quantity (90) and the terminal's
        ' user CE1.
        Assert.Equal("100|90|CE1", Scalar("SELECT printf('%d|%d|%s', QtPrima, Qt, UtenteIns) FROM WinCeRettifiche"))
        ' The same item read again is looked up again, with the stock just written.
        EnterText(GM, "Ca", "VITE6")
        Assert.Equal(90D, CDec(GM.Value("Qt")))
        Leave(Screen)
    End Sub

    <Fact>
    Public Sub ANewBarcodeIsLinkedToTheItemWithItsPriceAndLabels()
        Dim Screen As fpCodBar = Open(Of fpCodBar)(3)
        Dim GM As GoMaskCE.GoMaskCE = Mask(Screen)
        EnterText(GM, "BarCode", "8009999999999")
        ' The scanned code is carried into CaBarCode.
        Assert.Equal("8009999999999", GM.Value("CaBarCode"))
        EnterText(GM, "Ca", "DADO6")
        Assert.Equal("Dado M6", GM.Value("DesArt"))
        ' Written in the current culture's number format, matching the text the user would type.
        EnterText(GM, "PzNetto", (0.07D).ToString())
        EnterText(GM, "NEtichette", "2")
        Click(GM, "CmdOk")
        ' DADO6 is item 2, and the new code is stored as EAN.
        Assert.Equal("2|EAN", Scalar("SELECT CaId || '|' || IdBarCode FROM BarCode WHERE CaBarCode = '8009999999999'"))
        Assert.Equal("0.07", Scalar("SELECT printf('%.2f', Pz) FROM Listini WHERE JListino = 'L1' AND CaId = 2 ORDER BY DValidita DESC LIMIT 1"))
        ' Label request for AppId 3, item 2, 2 copies; the next test's request for AppId 4, item
        ' 1, 3 copies follows the same layout.
        Assert.Equal("WINCEPRINTETI;AZ1;CE1;3;2;2" & vbTab & "OK", File.ReadAllText(m_PrintLog).Trim())
        Leave(Screen)
    End Sub

    <Fact>
    Public Sub LabelsOfAnItemAreRequestedWithTheirCopies()
        Dim Screen As fpStaEti = Open(Of fpStaEti)(4)
        Dim GM As GoMaskCE.GoMaskCE = Mask(Screen)
        ' The item's barcode reads as the item.
        EnterText(GM, "Ca", "8001234567890")
        Assert.Equal("VITE6", GM.Value("Ca"))
        EnterText(GM, "NEtichette", "3")
        Click(GM, "CmdOk")
        Assert.Equal("WINCEPRINTETI;AZ1;CE1;4;1;3" & vbTab & "OK", File.ReadAllText(m_PrintLog).Trim())
        Leave(Screen)
    End Sub

    <Fact>
    Public Sub InventoryCountsAreWrittenAndAdded()
        Dim Screen As fpInvent = Open(Of fpInvent)(5)
        Dim GM As GoMaskCE.GoMaskCE = Mask(Screen)
        ' The depot is chosen before any item is read.
        EnterText(GM, "JDep", "MAG")
        EnterText(GM, "Ca", "VITE6")
        Assert.Equal(100D, CDec(GM.Value("Qt")))
        EnterText(GM, "Qt", "98")
        Click(GM, "CmdOk")
        ' The same item read again is looked up again: the quantity proposed is the stock not counted yet.
        EnterText(GM, "Ca", "VITE6")
        ' 2 is the stock of 100 less the 98 already counted, which QtRil shows.
        Assert.Equal(2D, CDec(GM.Value("Qt")))
        Assert.Equal(98D, CDec(GM.Value("QtRil")))
        Click(GM, "CmdOk")
        EnterText(GM, "Ca", "DADO6")
        ' DADO6 is confirmed with the quantity proposed for it, without typing one.
        Click(GM, "CmdOk")
        ' 105 = 98 + 2 + DADO6's proposed 5.
        Assert.Equal(105D, CDec(GM.Value("TotQt")))
        ' VITE6 has two count rows, both in MAG, the larger being 98.
        Assert.Equal("2|MAG|98", Scalar("SELECT printf('%d|%s|%d', COUNT(*), MIN(JDep), MAX(Qt)) FROM WinCeInventario WHERE CaId = 1"))
        Leave(Screen)
    End Sub

    <Fact>
    Public Sub ItemDataShowsTheListPricesAndWritesTheChanges()
        Dim Screen As fpArtAna = Open(Of fpArtAna)(6)
        Dim GM As GoMaskCE.GoMaskCE = Mask(Screen)
        EnterText(GM, "Ca", "VITE6")
        Assert.Equal({0.1D, 0.08D}, {CDec(GM.Value("PzListino1")), CDec(GM.Value("PzListino2"))})
        EnterText(GM, "JUbiArt", "B02")
        ' The price is set through the mask's Value, not typed and checked with Enter.
        GM.Value("PzListino2") = 0.09D
        Click(GM, "CmdOk")
        Assert.Equal("B02", Scalar("SELECT JUbiArt FROM Articoli WHERE CaId = 1"))
        ' The new price is read from L2's most recent row for item 1.
        Assert.Equal("0.09", Scalar("SELECT printf('%.2f', Pz) FROM Listini WHERE JListino = 'L2' AND CaId = 1 ORDER BY DValidita DESC LIMIT 1"))
        Leave(Screen)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList copies the list first, because disposing a form removes it from OpenForms during
        ' the loop. Screens left open by a test are closed before the print server and database
        ' go.
        For Each Screen As Form In Application.OpenForms.Cast(Of Form).ToList()
            Screen.Dispose()
        Next
        StopProcess(m_Print)
        m_Sql.Dispose()
    End Sub
End Class
