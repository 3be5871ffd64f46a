Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms

' GoMaskCE as a host form drives it, on the small definition in HostForm, under it-IT
' separators ("/" in dates, "," for decimals, "." for thousands).
Public Class GoMaskCETests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run before the constructor body, so this holds the culture from before
    ''' it-IT is set, and Dispose puts it back.
    ''' </summary>
    Private ReadOnly m_Culture As CultureInfo = Thread.CurrentThread.CurrentCulture
    Private ReadOnly m_Host As HostForm

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        ' xUnit runs each test on a new instance, so each test gets a freshly built HostForm.
        m_Host = New HostForm()
    End Sub

    Private ReadOnly Property GM() As GoMaskCE
        Get
            Return m_Host.GM
        End Get
    End Property

    <Fact>
    Public Sub DefinitionBuildsTheScreen()
        Dim Grid As DataGrid = CType(m_Host.Field("Grid"), DataGrid)

        ' Each field gets companion controls named by prefix plus field name, such as lbl_Ca with
        ' the field's label and tbl_Ca, which later shows the looked-up description.
        Assert.Equal("Articolo", m_Host.GM.Controls("lbl_Ca").Text)
        Assert.Equal("Salva", GM.ControlCE("Fz_Salva").Text)
        ' DDoc starts below tbl_Ca. Mese sits on the same row, 4 pixels after DDoc's right edge.
        Assert.True(m_Host.Field("DDoc").Top > m_Host.GM.Controls("tbl_Ca").Bottom)
        Assert.Equal(m_Host.Field("DDoc").Top, m_Host.Field("Mese").Top)
        Assert.Equal(GM.ControlCE("DDoc").Left + GM.ControlCE("DDoc").Width + 4, m_Host.Field("Mese").Left)
        Assert.True(m_Host.GM.Controls.ContainsKey("pcb_JConto"))
        Assert.Equal(300 - 36, m_Host.Field("Fz_Salva").Top)
        ' Function-key buttons follow one another, each starting one pixel after the previous
        ' one's right edge.
        Assert.Equal(m_Host.Field("Fz_Salva").Right + 1, m_Host.Field("Fz_Nota").Left)
        Assert.Equal({"Art.", "Qt"}, Grid.TableStyles("Righe").GridColumnStyles.Cast(Of DataGridColumnStyle).Select(Function(c) c.HeaderText))
    End Sub

    <Fact>
    Public Sub LayoutExpressionsAreWorkedOutLeftToRight()
        ' "10+20*2+100" is ((10+20)*2)+100; "50%Grid" is half of the grid's width less 4.
        Assert.Equal(160, m_Host.Field("Colli").Left)
        ' The percentage is taken of the grid width less 4, with integer division: a 404-pixel
        ' grid gives (404-4)*50\100 = 200.
        Assert.Equal((GM.ControlCE("Grid").Width - 4) * 50 \ 100, CType(m_Host.Field("Grid"), DataGrid).TableStyles("Righe").GridColumnStyles("Qt").Width)
    End Sub

    <Fact>
    Public Sub HostSetsHeightsWidthsAndStatesBeforeTheScreenIsBuilt()
        ' The shared host is closed first, since this test builds its own HostForm.
        m_Host.Close()
        ' The callback runs before the screen is built, so the heights, widths, states and types
        ' it sets shape the controls.
        Dim Host As New HostForm(Sub(Mask As GoMaskCE)
                                     Mask.ControlHeight("Nota") = "2X"
                                     Mask.ControlWidth("Grid", "Qt") = "30%Grid"
                                     Mask.State("Colli") = "R"
                                     Mask.State("Mese") = "N"
                                     Mask.VarType("DDoc") = GoMaskCE.eVarType.VarDateShort
                                 End Sub)
        Dim Nota As TextBox = CType(Host.Field("Nota"), TextBox)
        ' One text row is the measured height of "W" in the field's font. "2X" gives two rows plus
        ' 2, so a 13-pixel row gives 28.
        Dim Row As Integer = CInt(Host.GM.CreateGraphics().MeasureString("W", Nota.Font).Height)

        Assert.True(Nota.Multiline)
        Assert.Equal(Row * 2 + 2, Nota.Height)
        Assert.Equal((Host.GM.ControlCE("Grid").Width - 4) * 30 \ 100, CType(Host.Field("Grid"), DataGrid).TableStyles("Righe").GridColumnStyles("Qt").Width)
        ' State "R" turns Colli into a Label, and "N" leaves Mese out of the form entirely.
        Assert.IsType(Of Label)(Host.Field("Colli"))
        Assert.False(Host.GM.Controls.ContainsKey("Mese"))
        Host.GM.Value("DDoc") = 20231201
        ' VarDateShort shows only the month and year.
        Assert.Equal("12/2023", Host.Field("DDoc").Text)
        Host.Close()
    End Sub

    <Fact>
    Public Sub ValuesAreShownFormattedAndCheckedWhenTheFieldIsLeft()
        ' Setting a value also sets the text, formatted for the field's type and the culture.
        GM.Value("DDoc") = 20231225
        GM.Value("Mese") = 20231201
        GM.Value("Qt") = 1234.5D
        Assert.Equal("25/12/2023", m_Host.Field("DDoc").Text)
        Assert.Equal("12/2023", GM.TextValue("Mese"))
        Assert.Equal("1.234,50", m_Host.Field("Qt").Text)

        ' An empty Ca holds the focus (see the missing-value case below), so it is filled before
        ' the other fields are tried.
        m_Host.EnterText("Ca", "vite")
        ' 31 February is refused before the host's validation: the focus stays and Validating1 is
        ' not raised.
        m_Host.EnterText("DDoc", "31022023")
        Assert.Equal("DDoc", m_Host.FocusName)
        Assert.DoesNotContain("Validating1 DDoc=20230231", m_Host.Asked)

        ' A valid date is stored as yyyymmdd, both validation events reach the host, and the focus
        ' moves on to Mese.
        m_Host.EnterText("DDoc", "28022023")
        Assert.Equal(20230228, GM.Value("DDoc"))
        Assert.Equal("Mese", m_Host.FocusName)
        Assert.Contains("Validating1 DDoc=20230228", m_Host.Asked)
        Assert.Contains("Validating2 DDoc=20230228", m_Host.Asked)

        m_Host.FocusField("Qt")
        ' When the host answers Cancel to Validating2, the focus stays on Qt.
        m_Host.Validating2Answer = GoMaskCE.eValidating.Cancel
        m_Host.Field("Qt").Text = "7"
        m_Host.Press("Qt", Keys.Enter)
        Assert.Equal("Qt", m_Host.FocusName)
    End Sub

    <Theory>
    <InlineData("DDoc", "25/12/2023", "20231225")>
    <InlineData("DDoc", "29022024", "20240229")>
    <InlineData("DDoc", "", "0")>
    <InlineData("Mese", "12/2023", "20231201")>
    <InlineData("Mese", "", "0")>
    <InlineData("Qt", "1.234,5", "1234,5")>
    <InlineData("Colli", "-12", "-12")>
    <InlineData("JConto", "abc", "0")>
    Public Sub TypedTextBecomesTheValue(ByVal Name As String, ByVal Typed As String, ByVal Expected As String)
        m_Host.EnterText("Ca", "vite")
        m_Host.EnterText(Name, Typed)

        ' CStr follows it-IT, so 1234.5 reads "1234,5". Dates typed with or without slashes become
        ' yyyymmdd, empty text gives 0, and letters in JConto give 0 rather than an error.
        Assert.Equal(Expected, CStr(GM.Value(Name)))
        Assert.NotEqual(Name, m_Host.FocusName)
    End Sub

    <Theory>
    <InlineData("Colli", "40000")>
    <InlineData("JConto", "3000000000")>
    <InlineData("DDoc", "29022023")>
    <InlineData("Mese", "13/2023")>
    <InlineData("Ca", "")>
    Public Sub OutOfRangeWrongOrMissingValuesKeepTheFocus(ByVal Name As String, ByVal Typed As String)
        If Name <> "Ca" Then m_Host.EnterText("Ca", "vite")
        m_Host.EnterText(Name, Typed)

        ' Values too large for the field, 29 February of a non-leap year, month 13 and an empty Ca
        ' all keep the focus.
        Assert.Equal(Name, m_Host.FocusName)
        ' A refused value never reaches the host's Validating1.
        Assert.DoesNotContain(m_Host.Asked, Function(a) a.StartsWith("Validating1 " & Name))
    End Sub

    <Fact>
    Public Sub LookupsAndGridsGoThroughTheHostsEvents()
        m_Host.EnterText("Ca", "vite")
        ' Leaving Ca asks the host through SearchTable, and the description the host gives back is
        ' shown in tbl_Ca.
        Assert.Contains("SearchTable Ca Articoli,DesArt,vite,", m_Host.Asked)
        Assert.Equal("Vite M6", m_Host.GM.Controls("tbl_Ca").Text)

        m_Host.FocusField("JConto")
        ' F1 asks the host through SearchGrid, and its answer sets JConto to 4711 and fills
        ' RagSoc.
        m_Host.Press("JConto", Keys.F1)
        Assert.Contains("SearchGrid JConto CliFor,JConto,False,JConto,C,", m_Host.Asked)
        Assert.Equal(4711, GM.Value("JConto"))
        Assert.Equal("Rossi Spa", m_Host.Field("RagSoc").Text)

        ' Enter on JConto binds the grid through GridBind with the account as key, so the grid's
        ' current row reads Ca "A1".
        m_Host.Press("JConto", Keys.Enter)
        Assert.Contains("GridBind JConto Grid,Righe,4711,C", m_Host.Asked)
        Assert.Equal("A1", GM.Value("Grid", , , "Ca"))

        m_Host.FocusField("Grid")
        ' Enter in the grid reports the row, 11, through RowSelected.
        m_Host.Type("Grid", vbCr)
        Assert.Contains("RowSelected Grid 11", m_Host.Asked)
        ' Delete marks the row Deleted in the table rather than removing it, and the current row
        ' moves to "B2".
        m_Host.Press("Grid", Keys.Delete)
        Assert.Contains("RowDeleting Grid 11", m_Host.Asked)
        Assert.Equal(DataRowState.Deleted, m_Host.Rows.Rows(0).RowState)
        Assert.Equal("B2", GM.Value("Grid", , , "Ca"))
    End Sub

    <Fact>
    Public Sub SearchWindowShowsTheFieldOfItsKeyAndClosesOnThePickedRow()
        m_Host.Close()
        Dim Host As New HostForm(Nothing, HostForm.SearchDefinition)
        ' SearchKeyPage chooses the key field. Only that field is shown, and GridRefresh binds the
        ' grid with its value.
        Host.GM.SearchKeyPage() = "DesArt"
        Host.GM.Value(Host.GM.SearchKeyPage()) = "vite"
        Host.GM.GridRefresh(Host.GM.SearchKeyPage())

        Assert.True(Host.Field("DesArt").Visible)
        Assert.False(Host.Field("Ca").Visible)
        Assert.Contains("GridBind DesArt Grid,Righe,vite,", Host.Asked)

        Host.FocusField("DesArt")
        ' F2 moves to the next key, Ca, showing its field and hiding DesArt.
        Host.Press("DesArt", Keys.F2)
        Assert.Equal("Ca", Host.GM.SearchKeyPage())
        Assert.True(Host.Field("Ca").Visible)
        Assert.False(Host.Field("DesArt").Visible)

        Host.FocusField("Grid")
        Host.Type("Grid", vbCr)
        ' In the search window, picking a row closes the form right after RowSelected.
        Assert.Equal(Host.Asked.IndexOf("RowSelected Grid 11") + 1, Host.Asked.IndexOf("Close"))
        Assert.True(Host.IsDisposed)
    End Sub

    <Fact>
    Public Sub FunctionKeysBarcodeSuffixAndClose()
        m_Host.EnterText("Ca", "vite")
        m_Host.FocusField("Qt")
        ' Fz_Nota follows the focused field: it is enabled in Qt and disabled in Ca, while
        ' Fz_Salva stays enabled.
        Assert.True(GM.ControlCE("Fz_Nota").Enabled)
        m_Host.FocusField("Ca")
        Assert.False(GM.ControlCE("Fz_Nota").Enabled)
        Assert.True(GM.ControlCE("Fz_Salva").Enabled)

        ' F6 on Ca is ignored because Fz_Nota is disabled there.
        m_Host.Press("Ca", Keys.F6)
        Assert.DoesNotContain(m_Host.Asked, Function(a) a.StartsWith("KeyFunction"))
        m_Host.KeyFunctionFocus = "Qt"
        m_Host.Press("Ca", Keys.F5)
        ' F5 raises KeyFunction with the field, the button, the key and Ca's text in capitals. The
        ' host's KeyFunctionFocus then moves the focus to Qt.
        Assert.Contains("KeyFunction Ca Fz_Salva F5 VITE", m_Host.Asked)
        Assert.Equal("Qt", m_Host.FocusName)

        ' With suffix 9, the tab typed at the end completes the barcode. The reported text shows
        ' ChrW(29) as "@", and the focus goes where the host's BarCodeFocus says.
        GM.TextBarCodeSuffix() = 9
        m_Host.BarCodeFocus = "JConto"
        m_Host.FocusField("Ca")
        m_Host.Field("Ca").Text = ""
        m_Host.Type("Ca", "01" & ChrW(29) & "10" & vbTab)
        Assert.Contains("BarCodeSuffixChanged Ca=01@10", m_Host.Asked)
        Assert.Equal("JConto", m_Host.FocusName)

        m_Host.RefuseClosing = True
        ' ClosingValidating gives True even with RefuseClosing set, and Escape still ends in Close
        ' right after KeyEscape.
        Assert.True(GM.ClosingValidating())
        m_Host.Press("JConto", Keys.Escape)
        Assert.Equal(m_Host.Asked.IndexOf("KeyEscape JConto") + 1, m_Host.Asked.IndexOf("Close"))
        Assert.True(m_Host.IsDisposed)
    End Sub

    ' Two pages; "Note" holds no field. Key names of one field are whole entries of its list, and
    ' "Fz_Nota" is the start of "Fz_NotaRiga".
    Private Const PagesDefinition As String =
"<GoMaskCE>
  <TabPage NAME=""Tes"" TEXT=""Testata"" />
  <TabPage NAME=""Note"" TEXT=""Note"" />
  <TextBox NAME=""Ca"" PAGE=""Tes"" TEXTMAXLENGTH=""10"" KEYFUNCTION=""Fz_NotaRiga"" />
  <TextBox NAME=""Nota"" PAGE=""Tes"" TOP=""NEXTROW"" TEXTMAXLENGTH=""20"" KEYFUNCTION=""Fz_Nota,Fz_NotaRiga"" />
  <KeyFunction NAME=""Fz_Nota"" PAGE=""Tes"" KEYCODE=""F6"" TEXT=""Nota"" TOP=""Me.Height-64"" />
  <KeyFunction NAME=""Fz_NotaRiga"" PAGE=""Tes"" KEYCODE=""F7"" TEXT=""Riga"" TOP=""SAMEROW"" />
</GoMaskCE>"

    <Fact>
    Public Sub KeyFunctionsAreEnabledAndDisabledByWholeName()
        m_Host.Close()
        Dim Host As New HostForm(Nothing, PagesDefinition)

        Host.FocusField("Ca")
        ' Ca's list holds only "Fz_NotaRiga", and names are matched whole, so Fz_Nota is off for
        ' Ca even though that name starts with it.
        Assert.False(Host.GM.KeyFunctionEnabled("Ca", "Fz_Nota"))
        Assert.False(Host.GM.ControlCE("Fz_Nota").Enabled)
        Host.Press("Ca", Keys.F6)
        Assert.DoesNotContain(Host.Asked, Function(a) a.StartsWith("KeyFunction"))

        ' Enabling it at run time lets F6 through. The trailing space in the expected text is Ca's
        ' empty value.
        Host.GM.KeyFunctionEnabled("Ca", "Fz_Nota") = True
        Host.Press("Ca", Keys.F6)
        Assert.Contains("KeyFunction Ca Fz_Nota F6 ", Host.Asked)

        ' Disabling one entry leaves the field's other entries as they were.
        Host.GM.KeyFunctionEnabled("Nota", "Fz_Nota") = False
        Assert.True(Host.GM.KeyFunctionEnabled("Nota", "Fz_NotaRiga"))
        Host.FocusField("Nota")
        Host.Press("Nota", Keys.F7)
        Assert.Contains("KeyFunction Nota Fz_NotaRiga F7 ", Host.Asked)
        Host.Close()
    End Sub

    <Fact>
    Public Sub APageWithNoFieldsHasNoFirstFieldAndCanBeChosen()
        m_Host.Close()
        Dim Host As New HostForm(Nothing, PagesDefinition)
        Dim Pages As TabControl = Host.GM.Controls.OfType(Of TabControl)().Single()

        Assert.Equal("Ca", Host.GM.GetNameFirstControlOnPage("Tes"))
        ' A page with no fields gives an empty name rather than failing.
        Assert.Equal("", Host.GM.GetNameFirstControlOnPage("Note"))
        Pages.SelectedIndex = 1
        ' DoEvents lets the form handle the pending selection before it is checked.
        Application.DoEvents()
        Assert.Equal("Note", Pages.SelectedTab.Name)
        Host.Close()
    End Sub

    ''' <summary>
    ''' Disposes the test's host and gives the thread back the culture it had before the test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
        Thread.CurrentThread.CurrentCulture = m_Culture
    End Sub
End Class
