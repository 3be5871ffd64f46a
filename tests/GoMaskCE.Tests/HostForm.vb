Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' A host form as PlusCE's screens are: it sets FileDef and Language, reads the definition, sets
''' the font pack, builds the screen and answers the mask's events (what it was asked is kept).
''' </summary>
Public Class HostForm
    Inherits Form

    ''' <summary>
    ''' This is the default text the constructor writes to Forms\Test.xml. The grid's GRIDTABLENAME
    ''' "Righe" is the name of the Rows table that GM_GridBind binds.
    ''' </summary>
    Public Const Definition As String =
"<?xml version=""1.0"" encoding=""utf-8""?>
<GoMaskCE COLUMNLABELWIDTH=""1,SPRING"">
  <TextBox NAME=""Ca"" LABELWIDTH=""-1"" LABELTEXT=""Item"" LABELTEXTIT=""Articolo"" TEXTMAXLENGTH=""10"" TEXTUPPER=""true"" TEXTEMPTY=""false""
           TEXTBARCODE=""true"" SEARCHTABLECOMMAND=""Articoli,DesArt,Ca"" TABLEPOSITION=""Bottom"" TABLEWIDTH=""150"" KEYFUNCTION=""Fz_Salva"" />
  <TextBox NAME=""DDoc"" TOP=""NEXTROW"" LABELWIDTH=""-1"" LABELTEXTIT=""Data"" VARTYPE=""Date"" />
  <TextBox NAME=""Mese"" TOP=""SAMEROW"" LEFT=""DDoc.Right+4"" VARTYPE=""DateShort"" />
  <TextBox NAME=""Qt"" TOP=""NEXTROW"" LABELWIDTH=""-1"" LABELTEXTIT=""Quantità"" VARTYPE=""NumberDecimal"" TEXTMAXLENGTH=""8""
           TEXTNUMBERDECIMALS=""2"" TEXTNUMBERGROUP=""true"" KEYFUNCTION=""Fz_Salva,Fz_Nota"" />
  <TextBox NAME=""Colli"" TOP=""SAMEROW"" LEFT=""10+20*2+100"" VARTYPE=""NumberInt16"" TEXTMAXLENGTH=""6"" />
  <TextBox NAME=""JConto"" TOP=""NEXTROW"" LABELWIDTH=""-1"" LABELTEXTIT=""Conto"" VARTYPE=""NumberInt32"" TEXTMAXLENGTH=""6""
           SEARCHGRIDCOMMAND=""CliFor,JConto,,JConto,$C,%RagSoc"" GRIDBIND=""Grid,JConto,$C"" />
  <LabelBox NAME=""RagSoc"" TOP=""NEXTROW"" TEXTMAXLENGTH=""20"" />
  <TextBox NAME=""Nota"" TOP=""NEXTROW"" TEXTMAXLENGTH=""20"" />
  <DataGrid NAME=""Grid"" TOP=""NEXTROW"" WIDTH=""Me.Width"" HEIGHT=""80"" GRIDTABLENAME=""Righe"" GRIDROWDELETE=""true"">
    <GridColumn NAME=""Ca"" DBFIELD=""Ca"" LABELTEXT=""Art."" WIDTH=""50%Grid"" />
    <GridColumn NAME=""Qt"" DBFIELD=""Qt"" LABELTEXT=""Qt"" VARTYPE=""NumberDecimal"" TEXTNUMBERDECIMALS=""2"" WIDTH=""50%Grid"" />
    <GridColumn NAME=""RigaId"" DBFIELD=""RigaId"" VISIBLE=""false"" />
  </DataGrid>
  <Variable NAME=""TpTab"" />
  <KeyFunction NAME=""Fz_Salva"" KEYCODE=""F5"" TEXT=""Save"" TEXTIT=""Salva"" TOP=""Me.Height-36"" />
  <KeyFunction NAME=""Fz_Nota"" KEYCODE=""F6"" TEXT=""Nota"" TOP=""SAMEROW"" />
</GoMaskCE>"

    ''' <summary>
    ''' WithEvents is what allows the Handles clauses below; the constructor adds the mask to the
    ''' form's Controls.
    ''' </summary>
    Public WithEvents GM As New GoMaskCE
    ''' <summary>
    ''' Each handler appends one line, made of the event name and what it was asked, so a test can
    ''' compare the exact order of events.
    ''' </summary>
    Public ReadOnly Asked As New List(Of String)
    ' Answers the host gives.
    Public Validating2Answer As GoMaskCE.eValidating = GoMaskCE.eValidating.Ok
    ''' <summary>
    ''' GM_SearchTable returns this text as the search result.
    ''' </summary>
    Public FoundText As String = "Vite M6"
    ''' <summary>
    ''' GM_KeyFunction returns this as the control to focus next.
    ''' </summary>
    Public KeyFunctionFocus As String = ""
    ''' <summary>
    ''' GM_BarCodeSuffixChanged returns this as the control to focus next.
    ''' </summary>
    Public BarCodeFocus As String = ""
    ''' <summary>
    ''' GM_Closing copies this flag into Cancel.
    ''' </summary>
    Public RefuseClosing As Boolean
    ''' <summary>
    ''' This table has the name "Righe", the same name the definitions give in GRIDTABLENAME.
    ''' </summary>
    Public Rows As New DataTable("Righe")

    ''' <summary>
    ''' A test can pass this text as the constructor's Text argument to build a search mask in place
    ''' of Definition.
    ''' </summary>
    Public Const SearchDefinition As String =
"<GoMaskCE>
  <TextBox NAME=""Ca"" SEARCHKEY=""Ca"" LABELWIDTH=""60"" LABELTEXT=""Codice"" TEXTMAXLENGTH=""10"" GRIDBIND=""Grid,Ca"" />
  <TextBox NAME=""DesArt"" TOP=""SAMEROW"" SEARCHKEY=""DesArt"" LABELWIDTH=""60"" LABELTEXT=""Descrizione"" TEXTMAXLENGTH=""10"" GRIDBIND=""Grid,DesArt"" />
  <DataGrid NAME=""Grid"" TOP=""NEXTROW"" WIDTH=""Me.Width"" HEIGHT=""Me.Height-40"" GRIDTABLENAME=""Righe"" GRIDSEARCH=""true"">
    <GridColumn NAME=""Ca"" DBFIELD=""Ca"" LABELTEXT=""Codice"" WIDTH=""50%Grid"" />
    <GridColumn NAME=""RigaId"" DBFIELD=""RigaId"" VISIBLE=""false"" />
  </DataGrid>
</GoMaskCE>"

    ''' <summary>
    ''' The definition text is written to disk before FileDef is set and ReadFileDefinitions runs.
    ''' BeforeBuild runs after the definition is read and the font pack is set, but before
    ''' InitializeControls, so a test can change the mask's settings before its controls exist.
    ''' </summary>
    Public Sub New(Optional ByVal BeforeBuild As Action(Of GoMaskCE) = Nothing, Optional ByVal Text As String = Definition)
        ' FileDef below gets only the bare name Test.xml, and the text is written into a Forms
        ' folder next to the GoMaskCE assembly.
        Dim Forms As String = Path.Combine(Path.GetDirectoryName(GetType(GoMaskCE).Assembly.Location), "Forms")
        ' CreateDirectory does nothing when the folder already exists, and WriteAllText replaces
        ' the file left by an earlier form, so each new HostForm starts from its own text.
        Directory.CreateDirectory(Forms)
        File.WriteAllText(Path.Combine(Forms, "Test.xml"), Text)
        Rows.Columns.Add("Ca", GetType(String))
        Rows.Columns.Add("Qt", GetType(Decimal))
        Rows.Columns.Add("RigaId", GetType(Integer))
        ' These are two fixed rows, RigaId 11 and 12, which the RowSelected and RowDeleting
        ' handlers read back through GM.Value.
        Rows.Rows.Add("A1", 2.5D, 11)
        Rows.Rows.Add("B2", 4D, 12)
        ' AcceptChanges marks the seeded rows Unchanged, so any later row state comes only from
        ' what the mask does to the bound table.
        Rows.AcceptChanges()

        ' The form's client area and GM's bounds are both 240 by 300, so the mask fills the form.
        ClientSize = New Drawing.Size(240, 300)
        Controls.Add(GM)
        GM.FileDef = "Test.xml"
        GM.Bounds = New Drawing.Rectangle(0, 0, 240, 300)
        GM.Language = "IT"
        GM.ReadFileDefinitions()
        GM.FontPack = "Arial,14,Tahoma,08,10,08,10,10,10"
        If BeforeBuild IsNot Nothing Then BeforeBuild(GM)
        GM.InitializeControls()
        ' Showing the form and pumping messages creates the window handles and processes pending
        ' layout before a test starts pressing keys.
        Show()
        Application.DoEvents()
    End Sub

    Public Function Field(ByVal Name As String) As Control
        ' The result of GetControl is cast to Control; an object that is not a Control makes CType
        ' throw InvalidCastException.
        Return CType(GM.GetControl(Name), Control)
    End Function

    ''' <summary>Name of the field that has the focus.</summary>
    Public ReadOnly Property FocusName() As String
        Get
            ' When no control inside GM has the focus, ActiveControl is Nothing and reading Name
            ' throws.
            Return GM.ActiveControl.Name
        End Get
    End Property

    Public Sub FocusField(ByVal Name As String)
        GM.Focus(Name)
        ' DoEvents lets the focus change and any events it raises complete before the caller goes
        ' on.
        Application.DoEvents()
    End Sub

    ''' <summary>A key pressed on a field, as the keyboard hands it to the control.</summary>
    Public Sub Press(ByVal Name As String, ByVal Key As Keys)
        ' OnKeyDown is Protected on Control, so it is found by reflection with NonPublic and
        ' Instance flags. Invoking it dispatches to the field's own override and raises KeyDown as
        ' a real key would, without a window message.
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Field(Name), {New KeyEventArgs(Key)})
        Application.DoEvents()
    End Sub

    ''' <summary>Characters typed into a field: each goes through KeyPress and, unless handled, into a text box's text.</summary>
    Public Sub Type(ByVal Name As String, ByVal Text As String)
        Dim Target As Control = Field(Name)
        For Each C As Char In Text
            Dim e As New KeyPressEventArgs(C)
            ' The same KeyPressEventArgs object is passed in and then read back, so Handled shows
            ' whether any handler consumed the character.
            GetType(Control).GetMethod("OnKeyPress", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Target, {e})
            ' Only a character that no handler consumed is appended, and only to a TextBox. The
            ' caret is moved to the end so the next character lands after it, as with real typing.
            If Not e.Handled AndAlso TypeOf Target Is TextBox Then
                Target.Text &= C
                CType(Target, TextBox).SelectionStart = Target.Text.Length
            End If
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>Types the text into the field and confirms it with Enter.</summary>
    Public Sub EnterText(ByVal Name As String, ByVal Text As String)
        FocusField(Name)
        ' The text is assigned in one step and does not go through KeyPress, unlike Type; only the
        ' Enter key is pressed.
        Field(Name).Text = Text
        Press(Name, Keys.Enter)
    End Sub

    Private Sub GM_Validating1(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As GoMaskCE.eValidating) Handles GM.Validating1
        ' Only the value is recorded; FocusNextControl and Validating are left as the mask passed
        ' them.
        Asked.Add("Validating1 " & Name & "=" & CStr(GM.Value(Name)))
    End Sub

    Private Sub GM_Validating2(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As GoMaskCE.eValidating) Handles GM.Validating2
        Asked.Add("Validating2 " & Name & "=" & CStr(GM.Value(Name)))
        ' This hands back the answer the test set in Validating2Answer, which is Ok by default.
        Validating = Validating2Answer
    End Sub

    Private Sub GM_SearchTable(ByVal Name As String, ByVal TableName As String, ByVal ReturnField As String, ByVal Value1 As String, ByVal Value2 As String, ByVal Value3 As String, ByVal Value4 As String, ByVal Value5 As String, ByVal Value6 As String, ByRef Text As String, ByRef Cancel As Boolean) Handles GM.SearchTable
        ' Only the first two of the six search values are recorded.
        Asked.Add("SearchTable " & Name & " " & TableName & "," & ReturnField & "," & Value1 & "," & Value2)
        Text = FoundText
        ' Cancel is True exactly when FoundText is empty, so a test sets FoundText to "" to make
        ' the search find nothing.
        Cancel = FoundText = ""
    End Sub

    Private Sub GM_SearchGrid(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean) Handles GM.SearchGrid
        ' CStr turns a Nothing value into an empty string, so missing values show up as empty
        ' entries between the commas.
        Asked.Add("SearchGrid " & Name & " " & TableName & "," & SearchKey & "," & SearchDirect & "," & ReturnField & "," & CStr(Value1) & "," & CStr(Value2))
        ' Value gets a fixed number and Value2 a fixed text, whatever was searched; Cancel stays
        ' False.
        Value = 4711
        Value2 = "Rossi Spa"
    End Sub

    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        Asked.Add("GridBind " & Name & " " & GridName & "," & TableName & "," & CStr(Value1) & "," & CStr(Value2))
        ' Every bind gets the same Rows table, whatever the values passed in.
        GridBindingSource.DataSource = Rows
    End Sub

    Private Sub GM_RowSelected(ByVal Name As String, ByRef Sender As DataGrid, ByRef Cancel As Boolean) Handles GM.RowSelected
        ' The fourth argument of GM.Value names the grid column, here the hidden RigaId of the
        ' current row.
        Asked.Add("RowSelected " & Name & " " & CStr(GM.Value(Name, , , "RigaId")))
    End Sub

    Private Sub GM_RowDeleting(ByVal Name As String, ByRef Sender As DataGrid, ByRef Deleting As GoMaskCE.eDeleting) Handles GM.RowDeleting
        Asked.Add("RowDeleting " & Name & " " & CStr(GM.Value(Name, , , "RigaId")))
        ' Every deletion is allowed with OkAndNotMessage.
        Deleting = GoMaskCE.eDeleting.OkAndNotMessage
    End Sub

    Private Sub GM_KeyFunction(ByVal Name As String, ByVal KeyFunctionName As String, ByVal KeyCode As String, ByRef FocusControlName As String, ByRef Cancel As Boolean) Handles GM.KeyFunction
        Asked.Add("KeyFunction " & Name & " " & KeyFunctionName & " " & KeyCode & " " & CStr(GM.Value(Name)))
        ' FocusControlName takes KeyFunctionFocus, which is empty unless a test sets it.
        FocusControlName = KeyFunctionFocus
    End Sub

    Private Sub GM_BarCodeSuffixChanged(ByVal Name As String, ByRef FocusNextControl As String) Handles GM.BarCodeSuffixChanged
        Asked.Add("BarCodeSuffixChanged " & Name & "=" & CStr(GM.Value(Name)))
        ' FocusNextControl takes BarCodeFocus, which is empty unless a test sets it.
        FocusNextControl = BarCodeFocus
    End Sub

    Private Sub GM_KeyEscape(ByVal Name As String, ByRef FocusNextControl As String, ByRef Cancel As Boolean) Handles GM.KeyEscape
        ' The escape is only recorded; Cancel and FocusNextControl keep the values the mask
        ' passed.
        Asked.Add("KeyEscape " & Name)
    End Sub

    Private Sub GM_Closing(ByRef Cancel As Boolean) Handles GM.Closing
        Asked.Add("Closing")
        ' Closing is refused only when the test has set RefuseClosing.
        Cancel = RefuseClosing
    End Sub

    Private Sub GM_Close() Handles GM.Close
        Asked.Add("Close")
        ' The Close event closes the host form itself.
        Close()
    End Sub
End Class
