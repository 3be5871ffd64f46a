' Turns comma-separated command strings held on each field descriptor into host events for table
' lookups, grid searches, grid binding, function keys and closing, then writes what the host hands
' back into field values, labels, focus and grid state. Two evaluators compute layout numbers from
' small expressions built from literals, percentages of other controls' widths, and properties of
' controls, pages or grid columns, applied strictly left to right. The search-grid, key-function
' and close paths set m_NoValidating while host code runs and clear it afterwards. The formatting
' methods turn stored values into display text: eight-character values are reordered around
' m_DateSeparator, and numbers are formatted through a built numeric picture.
Partial Public Class GoMaskCE
    Inherits System.Windows.Forms.UserControl

    Dim m_ActiveClose As Boolean

#Region " Events "

#End Region

#Region " Event Function "

#End Region

#Region " Events Declaration "
    ''' <summary>
    ''' The raising methods read Cancel, TextNotFound, the search values and FocusControlName back
    ''' after each event returns, so host handlers report their results through those arguments.
    ''' </summary>
    Public Event Close As CloseEventHandler
    Public Event SearchTable As SearchTableEventHandler
    Public Event SearchGrid As SearchGridEventHandler
    Public Event GridBind As GridBindEventHandler
    Public Event KeyFunction As KeyFunctionEventHandler
#End Region

#Region " Private Methods "

    ''' <summary>
    ''' The command layout is: item 0 is the program ID, item 1 is the command, and items 2 to 7
    ''' name up to six sources. Each source is resolved by GetValueFromGridCommand and turned into a
    ''' string; absent items give "". For example, "PRG,CMD,A" fills Search(1) from A and leaves
    ''' Search(2) to Search(6) empty. After SearchTable is raised, TextNotFound (or "" when
    ''' cancelled) is shown, and the host's Cancel is returned.
    ''' </summary>
    Private Function EventSearchTable(ByRef ControlCE As GoControlCE) As Boolean
        Dim SearchData() As String
        Dim SearchTableProgramID As String = ""
        Dim SearchTableCommand As String = ""
        Dim TextNotFound As String = ""
        Dim Cancel As Boolean = False
        Dim Search(6) As String
        Dim i As Integer
        ' Program ID and command are taken untrimmed; only the source items are trimmed before
        ' they are resolved.
        SearchData = ControlCE.SearchTableCommand.Split(",")
        SearchTableProgramID = SearchData(0)
        If UBound(SearchData) >= 1 Then SearchTableCommand = SearchData(1)
        For i = 1 To 6
            If UBound(SearchData) >= i + 1 Then
                Search(i) = GetValueFromGridCommand(SearchData(i + 1).Trim).ToString
            Else
                Search(i) = ""
            End If
        Next
        RaiseEvent SearchTable(ControlCE.Name, SearchTableProgramID, SearchTableCommand, Search(1), Search(2), Search(3), Search(4), Search(5), Search(6), TextNotFound, Cancel)
        ' A nonzero TableWidth with a set TableIndex sends the text to the label held at
        ' TableIndex in Container. Otherwise only a control that is itself a Label or LabelBox
        ' shows it, and other control types show nothing.
        If ControlCE.TableWidth <> 0 And ControlCE.TableIndex <> -1 Then
            DirectCast(ControlCE.Container(ControlCE.TableIndex), Label).Text = IIf(Cancel, "", TextNotFound)
        ElseIf ControlCE.ControlType = eControlType.Label Or ControlCE.ControlType = eControlType.LabelBox Then
            DirectCast(ControlCE.Container(ControlCE.ControlIndex), Label).Text = IIf(Cancel, "", TextNotFound)
        End If
        Return Cancel
    End Function

    ''' <summary>
    ''' The command layout is: 0 program ID, 1 command, 2 a row-add flag or key source, 3 search
    ''' field ID, 4 to 12 up to nine more sources. Items 0 to 3 are read unconditionally, so the
    ''' string needs at least four items. For example, "P,C,TRUE,FLD,%Desc" gives RowAdd True, an
    ''' empty key value, and SearchName(1) = "%Desc". Returns the host's Cancel.
    ''' </summary>
    Private Function EventSearchGrid(ByRef ControlCE As GoControlCE, ByVal FromEnterKey As Boolean) As Boolean
        Dim SearchData() As String
        Dim SearchTableProgramID As String = ""
        Dim SearchTableCommand As String = ""
        Dim RowAdd As Boolean = False
        Dim SearchFieldID As String = ""
        Dim Cancel As Boolean = False
        Dim SearchName(9) As String
        Dim SearchValue(9) As Object
        Dim i As Integer

        ' Held True through the event and the whole write-back below, so the values assigned
        ' through Me.Value are set while the flag is up.
        m_NoValidating = True

        SearchData = ControlCE.SearchGridCommand.Split(",")
        SearchTableProgramID = SearchData(0)
        SearchTableCommand = SearchData(1)
        SearchValue(0) = Nothing
        ' From the Enter key, the control's own current value is the key, whatever item 2 says.
        If FromEnterKey Then
            RowAdd = True
            SearchValue(0) = ControlCE.Value
        ElseIf StrComp(SearchData(2), "TRUE", CompareMethod.Text) = 0 Then
            RowAdd = True
        ElseIf SearchData(2).Trim <> "" Then
            RowAdd = True
            SearchName(0) = SearchData(2).Trim
            SearchValue(0) = GetValueFromGridCommand(SearchData(2).Trim)
        End If
        SearchFieldID = SearchData(3)
        For i = 1 To 9
            If UBound(SearchData) >= i + 3 Then
                SearchName(i) = SearchData(i + 3).Trim
                SearchValue(i) = GetValueFromGridCommand(SearchData(i + 3).Trim)
            Else
                SearchName(i) = ""
                SearchValue(i) = Nothing
            End If
        Next
        RaiseEvent SearchGrid(ControlCE.Name, SearchTableProgramID, SearchTableCommand, RowAdd, SearchFieldID, SearchValue(0), SearchValue(1), SearchValue(2), SearchValue(3), SearchValue(4), SearchValue(5), SearchValue(6), SearchValue(7), SearchValue(8), SearchValue(9), Cancel)
        If Not Cancel Then
            ' The key value goes back into the originating control even when it is still Nothing,
            ' as after a TRUE flag the host did not fill.
            Me.Value(ControlCE.Name, True, -1, "") = SearchValue(0)
            For i = 1 To 9
                If SearchName(i) <> "" Then
                    ' Only names starting with "%" are targets. The prefix is stripped to get the
                    ' control that receives the host's value; other names are inputs only.
                    If SearchName(i).Substring(0, 1) = "%" Then
                        Me.Value(SearchName(i).Substring(1), True, -1, "") = SearchValue(i)
                    End If
                End If
            Next
        End If
        m_NoValidating = False
        Return Cancel
    End Function

    ''' <summary>
    ''' Item 0 of GridBind names the grid entry in m_Controls, and items 1 to 9 are sources resolved
    ''' by GetValueFromGridCommand, with absent ones passed as Nothing. The host fills the grid's
    ''' GridBindingSource during the event. The grid's DataSource is then set whatever Cancel is,
    ''' while focus, selection and column width are adjusted only when not cancelled.
    ''' </summary>
    Private Sub EventGridBind(ByRef ControlCE As GoControlCE)
        Dim GridBindData() As String
        Dim GridName As String = ""
        Dim GridControlCE As GoControlCE
        Dim Cancel As Boolean = False
        Dim GridBindValue(9) As Object
        Dim i As Integer
        Dim GridTable As DataGrid

        GridBindData = ControlCE.GridBind.Split(",")
        GridName = GridBindData(0)
        For i = 1 To 9
            If UBound(GridBindData) >= i Then
                GridBindValue(i) = GetValueFromGridCommand(GridBindData(i).Trim)
            Else
                GridBindValue(i) = Nothing
            End If
        Next
        ' GridName must name an existing entry, because its GridTableName and GridBindingSource
        ' are read as arguments to the event.
        GridControlCE = m_Controls.Item(GridName)
        RaiseEvent GridBind(ControlCE.Name, GridName, GridControlCE.GridTableName, ControlCE.SearchKey, GridBindValue(1), GridBindValue(2), GridBindValue(3), GridBindValue(4), GridBindValue(5), GridBindValue(6), GridBindValue(7), GridBindValue(8), GridBindValue(9), GridControlCE.GridBindingSource, Cancel)
        ' The grid picks its table style by the name of its list when its source is set, and
        ' Mono names a BindingSource's list after its row type: the grid is bound to the table
        ' the host has just put in the binding source.
        DirectCast(GridControlCE.Container(GridControlCE.ControlIndex), DataGrid).DataSource = GridControlCE.GridBindingSource.DataSource
        If Not Cancel Then
            GridTable = GridControlCE.Container(GridControlCE.ControlIndex)
            If GridTable.Enabled Then GridTable.Focus()
            ' Clears the highlight of the previously current row before the grid is moved to row
            ' 0.
            If GridTable.CurrentRowIndex <> -1 Then GridTable.UnSelect(GridTable.CurrentRowIndex)
            ' Reading Handle creates the window handle if it does not exist yet, so the grid is
            ' realized before its current row is set.
            If Not GridTable.IsHandleCreated Then GridTable.Handle.ToString()
            GridTable.CurrentRowIndex = 0
            GridSelectCurrentRow(GridControlCE)
            ' More rows than fit means the vertical scroll bar shows, so the first visible column
            ' gives up that bar's width. This relies on the data source being a DataTable.
            If DirectCast(GridControlCE.GridBindingSource.DataSource, DataTable).Rows.Count > GridTable.VisibleRowCount Then
                ' Needs a first table style whose column at FirstVisibleColumn is a
                ' GoDataGridColumnStyle. Width is always recomputed from WidthExt, so binding
                ' again does not shrink the column twice: with a 16-pixel bar, a WidthExt of 100
                ' gives 84.
                With DirectCast(GridTable.TableStyles(0).GridColumnStyles(GridTable.FirstVisibleColumn), GoDataGridColumnStyle)
                    .Width = .WidthExt - SystemInformation.VerticalScrollBarWidth
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' F1 prefers the grid search when the control has one, and F2 first tries the grid-search and
    ''' search-key behaviour. Any other key, or F1 or F2 when those don't apply, raises KeyFunction
    ''' only when the key is registered for the control.
    ''' </summary>
    Private Sub EventKeyFunction(ByRef ControlCE As GoControlCE, ByVal KeyCode As String)
        Dim FocusControlName As String = ""
        Dim Cancel As Boolean = False
        Dim NoLongChangeFocus As Boolean

        Select Case KeyCode

            Case "F1"
                If ControlCE.SearchGridCommand <> "" Then
                    ControlToValue(ControlCE)
                    ' Validation runs only when the host did not cancel the search; in both cases
                    ' focus returns to the control that pressed F1.
                    If Not EventSearchGrid(ControlCE, False) Then
                        FocusControlName = ""
                        NoLongChangeFocus = ControlValidating(ControlCE, FocusControlName)
                    End If
                    Me.Focus(ControlCE.Name, True, "")
                ElseIf KeyFunctionCodeExists(ControlCE, KeyCode) Then
                    ' m_ActiveKeyFunction stays True for the handler and the refocus that follows,
                    ' and m_NoValidating only for the handler.
                    m_ActiveKeyFunction = True
                    ControlToValue(ControlCE)
                    FocusControlName = ""
                    m_NoValidating = True
                    RaiseEvent KeyFunction(ControlCE.Name, KeyFunctionName(ControlCE, KeyCode), KeyCode, FocusControlName, Cancel)
                    m_NoValidating = False
                    ' Focus goes to the control the host named in FocusControlName, or back to the
                    ' control that raised the key when the host left it empty.
                    Me.Focus(CStr(IIf(FocusControlName <> "", FocusControlName, ControlCE.Name)), True, "")
                    m_ActiveKeyFunction = False
                End If
            Case "F2"
                If ControlCE.GridSearch Then
                    ' When FocusFirstControlSearchKey returns False, control simply falls out of
                    ' the Select, so both outcomes end the method here.
                    If FocusFirstControlSearchKey(ControlCE) Then Exit Sub
                ElseIf ControlCE.SearchKey <> "" Then
                    Dim i As Integer
                    ' Advances the page to the next search key, wrapping around. With keys A, B, C
                    ' and the page on C, i is 3, which equals Count, so A is chosen. A key not in
                    ' the list gives i = 0, which also selects item 1.
                    i = SearchKeyToIndex(CType(m_ControlsPage.Item(ControlCE.Page), GoControlPageCE).SearchKey)
                    CType(m_ControlsPage.Item(ControlCE.Page), GoControlPageCE).SearchKey = CStr(m_SearchKeys.Item(IIf(i = m_SearchKeys.Count, 1, i + 1)))
                    ' Re-applies visibility and focus so the edit boxes match the newly chosen
                    ' key.
                    SearchKeySetControls(ControlCE.Page)
                ElseIf KeyFunctionCodeExists(ControlCE, KeyCode) Then
                    m_ActiveKeyFunction = True
                    ControlToValue(ControlCE)
                    FocusControlName = ""
                    m_NoValidating = True
                    RaiseEvent KeyFunction(ControlCE.Name, KeyFunctionName(ControlCE, KeyCode), KeyCode, FocusControlName, Cancel)
                    m_NoValidating = False
                    Me.Focus(CStr(IIf(FocusControlName <> "", FocusControlName, ControlCE.Name)), True, "")
                    m_ActiveKeyFunction = False
                End If
            Case Else
                If KeyFunctionCodeExists(ControlCE, KeyCode) Then
                    m_ActiveKeyFunction = True
                    ControlToValue(ControlCE)
                    FocusControlName = ""
                    m_NoValidating = True
                    RaiseEvent KeyFunction(ControlCE.Name, KeyFunctionName(ControlCE, KeyCode), KeyCode, FocusControlName, Cancel)
                    m_NoValidating = False
                    Me.Focus(CStr(IIf(FocusControlName <> "", FocusControlName, ControlCE.Name)), True, "")
                    m_ActiveKeyFunction = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Raises Close with both flags raised for the duration of the handlers and lowered in reverse
    ''' order afterwards.
    ''' </summary>
    Private Sub EventClose()
        ' True only while Close handlers run; the form closing then does not check the fields.
        m_ActiveClose = True
        m_NoValidating = True
        RaiseEvent Close()
        m_NoValidating = False
        m_ActiveClose = False
    End Sub

    ''' <summary>
    ''' Measures the height of "W" in the given font and takes the number before the first X (either
    ''' case) as a row count. Returns rows × height + 2. For example, "3x10" with a 13-pixel row
    ''' gives 41; anything after the X is ignored. The measured Single height is rounded on
    ''' assignment to Integer, and a non-numeric count makes Integer.Parse throw.
    ''' </summary>
    Private Function GetControlHeightFromString(ByVal ControlHeightString As String, ByRef ControlFont As Font) As Integer
        Dim StringFormat As SizeF
        Dim Graphs As Graphics
        Dim ControlRows As String()
        Dim RowHeight As Integer
        Graphs = Me.CreateGraphics()
        StringFormat = Graphs.MeasureString("W", ControlFont)
        Graphs.Dispose()
        RowHeight = StringFormat.Height
        ControlRows = ControlHeightString.ToUpper.Split("X")
        Return (RowHeight * Integer.Parse(ControlRows(0)) + 2)
    End Function

    ''' <summary>
    ''' Evaluates a layout expression for a control on Page and returns pixels. Each operand is
    ''' paired with the operator before it, and the first operand is paired with +. There is no
    ''' precedence: "10+20*2" is (10+20)*2 = 60.
    ''' </summary>
    Private Function GetControlBoundsFromString(ByVal ControlBoundsString As String, ByVal Page As String) As Integer

        Dim ControlBounds As New ArrayList
        Dim ControlBoundsPercent() As String
        Dim ControlBoundsProperty() As String
        Dim ControlBoundsOperations As New ArrayList
        Dim i, First As Integer
        Dim Osp As Char
        Dim TotalControlBounds As Integer
        Dim ColumnIndex As Integer

        First = 0
        Osp = "+"
        For i = 0 To ControlBoundsString.Length - 1
            ' Every operator character ends the current operand, so "-" always means subtraction
            ' and never a sign on a number.
            If ControlBoundsString.Substring(i, 1) = "+" OrElse _
               ControlBoundsString.Substring(i, 1) = "-" OrElse _
               ControlBoundsString.Substring(i, 1) = "*" OrElse _
               ControlBoundsString.Substring(i, 1) = "/" OrElse _
               ControlBoundsString.Substring(i, 1) = "\" Then

                ControlBounds.Add(ControlBoundsString.Substring(First, i - First).Trim)
                ControlBoundsOperations.Add(Osp)
                First = i + 1
                Osp = CChar(ControlBoundsString.Substring(i, 1))

            End If
        Next
        ' Adds the last operand. A trailing operator adds nothing, so "10+" evaluates to 10.
        If First < ControlBoundsString.Length Then
            ControlBounds.Add(ControlBoundsString.Substring(First).Trim)
            ControlBoundsOperations.Add(Osp)
        End If

        For i = 0 To ControlBounds.Count - 1

            ' Every operand ends up as text, and the final loop parses each one with
            ' Integer.Parse.
            If IsNumericExt(ControlBounds(i).ToString) Then
                ControlBounds(i) = ControlBounds(i).ToString
            Else
                If ControlBounds(i).ToString.IndexOf("%"c) <> -1 Then
                    ControlBoundsPercent = ControlBounds(i).ToString.Split("%")
                    ' "N%Name" takes N percent of the named control's width less 4, using integer
                    ' division. For example, "50%Grid" with a width of 204 gives (200*50)\100 =
                    ' 100.
                    ControlBounds(i) = (((CType(m_Controls.Item(ControlBoundsPercent(1)), GoControlCE).Width - 4) * CInt(ControlBoundsPercent(0))) \ 100).ToString
                Else
                    ControlBoundsProperty = ControlBounds(i).ToString.Split(".")
                    Select Case ControlBoundsProperty(0).ToUpper
                        Case "ME"
                            Select Case ControlBoundsProperty(1).ToUpper
                                Case "HEIGHT"
                                    ControlBounds(i) = CType(m_ControlsPage.Item(Page), GoControlPageCE).Height.ToString
                                Case "WIDTH"
                                    ControlBounds(i) = CType(m_ControlsPage.Item(Page), GoControlPageCE).Width.ToString
                            End Select
                            ' The column index is the single character one place past the keyword:
                            ' "Me.ColumnWidth(2)" reads the 2. The three keywords never contain
                            ' each other, so at most one of these branches matches.
                            If ControlBoundsProperty(1).IndexOf("COLUMNWIDTH", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                                ColumnIndex = Integer.Parse(ControlBoundsProperty(1).Substring(ControlBoundsProperty(1).IndexOf("COLUMNWIDTH", StringComparison.CurrentCultureIgnoreCase) + 12, 1))
                                ControlBounds(i) = CType(m_ControlsPage.Item(Page), GoControlPageCE).ColumnWidth(ColumnIndex).ToString
                            End If
                            If ControlBoundsProperty(1).IndexOf("COLUMNLABELWIDTH", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                                ColumnIndex = Integer.Parse(ControlBoundsProperty(1).Substring(ControlBoundsProperty(1).IndexOf("COLUMNLABELWIDTH", StringComparison.CurrentCultureIgnoreCase) + 17, 1))
                                ControlBounds(i) = CType(m_ControlsPage.Item(Page), GoControlPageCE).ColumnLabelWidth(ColumnIndex).ToString
                            End If
                            If ControlBoundsProperty(1).IndexOf("COLUMNTEXTWIDTH", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                                ColumnIndex = Integer.Parse(ControlBoundsProperty(1).Substring(ControlBoundsProperty(1).IndexOf("COLUMNTEXTWIDTH", StringComparison.CurrentCultureIgnoreCase) + 16, 1))
                                ' The text part of a page column is its full width minus its label
                                ' width.
                                ControlBounds(i) = (CType(m_ControlsPage.Item(Page), GoControlPageCE).ColumnWidth(ColumnIndex) - CType(m_ControlsPage.Item(Page), GoControlPageCE).ColumnLabelWidth(ColumnIndex)).ToString
                            End If
                        Case Else
                            ' Any other prefix names a control in m_Controls, and RIGHT is its
                            ' Left + Width. A property not listed leaves the operand as text, and
                            ' Integer.Parse then throws.
                            Select Case ControlBoundsProperty(1).ToUpper
                                Case "TOP"
                                    ControlBounds(i) = CType(m_Controls.Item(ControlBoundsProperty(0)), GoControlCE).Top.ToString
                                Case "LEFT"
                                    ControlBounds(i) = CType(m_Controls.Item(ControlBoundsProperty(0)), GoControlCE).Left.ToString
                                Case "HEIGHT"
                                    ControlBounds(i) = CType(m_Controls.Item(ControlBoundsProperty(0)), GoControlCE).Height.ToString
                                Case "WIDTH"
                                    ControlBounds(i) = CType(m_Controls.Item(ControlBoundsProperty(0)), GoControlCE).Width.ToString
                                Case "RIGHT"
                                    ControlBounds(i) = (CType(m_Controls.Item(ControlBoundsProperty(0)), GoControlCE).Left + CType(m_Controls.Item(ControlBoundsProperty(0)), GoControlCE).Width).ToString
                                Case "LABELWIDTH"
                                    ControlBounds(i) = CType(m_Controls.Item(ControlBoundsProperty(0)), GoControlCE).LabelWidth.ToString
                                Case "TEXTWIDTH"
                                    ControlBounds(i) = CType(m_Controls.Item(ControlBoundsProperty(0)), GoControlCE).TextWidth.ToString
                            End Select
                    End Select
                End If
            End If

        Next

        'Operations
        TotalControlBounds = 0
        ' Applies the operators in order from a running total of 0. "/" divides in floating point
        ' and rounds back to Integer, half to even, so 5/2 gives 2 and 7/2 gives 4. "\" truncates
        ' instead, so 7\2 gives 3.
        For i = 0 To ControlBounds.Count - 1
            Select Case ControlBoundsOperations(i).ToString
                Case "-"
                    TotalControlBounds = TotalControlBounds - Integer.Parse(ControlBounds(i).ToString)
                Case "*"
                    TotalControlBounds = TotalControlBounds * Integer.Parse(ControlBounds(i).ToString)
                Case "/"
                    TotalControlBounds = TotalControlBounds / Integer.Parse(ControlBounds(i).ToString)
                Case "\"
                    TotalControlBounds = TotalControlBounds \ Integer.Parse(ControlBounds(i).ToString)
                Case Else
                    TotalControlBounds = TotalControlBounds + Integer.Parse(ControlBounds(i).ToString)
            End Select
        Next

        Return TotalControlBounds

    End Function

    ''' <summary>
    ''' Uses the same tokenizing and left-to-right evaluation as GetControlBoundsFromString, but
    ''' operands name columns of the grid ControlCE. There is no percent or Me form. WIDTH and RIGHT
    ''' include the column's label plus one pixel. For example, "Code.Right+2" with Left 0,
    ''' LabelWidth 40 and Width 60 gives 101 + 2 = 103.
    ''' </summary>
    Private Function GetControlGridColumnBoundsFromString(ByRef ControlCE As GoControlCE, ByVal ControlGridColumnBoundsString As String) As Integer

        Dim ControlGridColumnBounds As New ArrayList
        Dim ControlGridColumnBoundsDisplacement As String()
        Dim ControlGridColumnBoundsOperations As New ArrayList
        Dim i, First As Integer
        Dim Osp As Char
        Dim x As Integer

        First = 0
        Osp = "+"
        For i = 0 To ControlGridColumnBoundsString.Length - 1
            If ControlGridColumnBoundsString.Substring(i, 1) = "+" OrElse _
               ControlGridColumnBoundsString.Substring(i, 1) = "-" OrElse _
               ControlGridColumnBoundsString.Substring(i, 1) = "*" OrElse _
               ControlGridColumnBoundsString.Substring(i, 1) = "/" OrElse _
               ControlGridColumnBoundsString.Substring(i, 1) = "\" Then

                ControlGridColumnBounds.Add(ControlGridColumnBoundsString.Substring(First, i - First).Trim)
                ControlGridColumnBoundsOperations.Add(Osp)
                First = i + 1
                Osp = CChar(ControlGridColumnBoundsString.Substring(i, 1))

            End If
        Next
        If First < ControlGridColumnBoundsString.Length Then
            ControlGridColumnBounds.Add(ControlGridColumnBoundsString.Substring(First).Trim)
            ControlGridColumnBoundsOperations.Add(Osp)
        End If

        For i = 0 To ControlGridColumnBounds.Count - 1

            If IsNumericExt(ControlGridColumnBounds(i).ToString) Then
                ControlGridColumnBounds(i) = ControlGridColumnBounds(i).ToString
            Else

                ControlGridColumnBoundsDisplacement = ControlGridColumnBounds(i).ToString.Split(".")
                ' An operand with no dot has no element 1 and throws here, and an unlisted
                ' property leaves text that makes the later Integer.Parse throw.
                Select Case ControlGridColumnBoundsDisplacement(1).ToUpper
                    Case "TOP"
                        ControlGridColumnBounds(i) = ControlCE.Item(ControlGridColumnBoundsDisplacement(0)).Top.ToString
                    Case "LEFT"
                        ControlGridColumnBounds(i) = ControlCE.Item(ControlGridColumnBoundsDisplacement(0)).Left.ToString
                    Case "HEIGHT"
                        ControlGridColumnBounds(i) = ControlCE.Item(ControlGridColumnBoundsDisplacement(0)).Height.ToString
                    Case "WIDTH"
                        ControlGridColumnBounds(i) = (ControlCE.Item(ControlGridColumnBoundsDisplacement(0)).LabelWidth + ControlCE.Item(ControlGridColumnBoundsDisplacement(0)).Width + 1).ToString
                    Case "RIGHT"
                        ControlGridColumnBounds(i) = (ControlCE.Item(ControlGridColumnBoundsDisplacement(0)).Left + ControlCE.Item(ControlGridColumnBoundsDisplacement(0)).LabelWidth + ControlCE.Item(ControlGridColumnBoundsDisplacement(0)).Width + 1).ToString
                    Case "LABELWIDTH"
                        ControlGridColumnBounds(i) = ControlCE.Item(ControlGridColumnBoundsDisplacement(0)).LabelWidth.ToString
                End Select
            End If

        Next

        'Operations
        x = 0
        For i = 0 To ControlGridColumnBounds.Count - 1
            Select Case ControlGridColumnBoundsOperations(i).ToString
                Case "-"
                    x = x - Integer.Parse(ControlGridColumnBounds(i).ToString)
                Case "*"
                    x = x * Integer.Parse(ControlGridColumnBounds(i).ToString)
                Case "/"
                    x = x / Integer.Parse(ControlGridColumnBounds(i).ToString)
                Case "\"
                    x = x \ Integer.Parse(ControlGridColumnBounds(i).ToString)
                Case Else
                    x = x + Integer.Parse(ControlGridColumnBounds(i).ToString)
            End Select
        Next

        Return x

    End Function

    ''' <summary>
    ''' Makes two passes over the page's control index range. The first makes visible and focuses
    ''' the first search-key TextBox whose key equals the page's current key, ignoring case. The
    ''' second shows every other search-key TextBox exactly when its key also matches. When nothing
    ''' matches, no control is focused and all of them are hidden.
    ''' </summary>
    Private Sub SearchKeySetControls(ByVal Page As String)
        Dim ControlCE As GoControlCE
        Dim ControlNameFocus As String = ""
        Dim i As Integer

        'Set focus
        For i = CType(m_ControlsPage.Item(Page), GoControlPageCE).ControlStartIndex To _
                CType(m_ControlsPage.Item(Page), GoControlPageCE).ControlEndIndex
            ' Here m_Controls is read by position within the page's start and end indexes, whereas
            ' elsewhere it is read by name.
            ControlCE = m_Controls.Item(i)
            If ControlCE.SearchKey <> "" And ControlCE.ControlType = eControlType.TextBox Then
                If StrComp(ControlCE.SearchKey, CType(m_ControlsPage.Item(Page), GoControlPageCE).SearchKey, CompareMethod.Text) = 0 Then
                    ControlNameFocus = ControlCE.Name
                    Me.Visible(ControlNameFocus, "") = True
                    Me.Focus(ControlNameFocus, False, "")
                    Exit For
                End If
            End If
        Next

        For i = CType(m_ControlsPage.Item(Page), GoControlPageCE).ControlStartIndex To _
                CType(m_ControlsPage.Item(Page), GoControlPageCE).ControlEndIndex
            ControlCE = m_Controls.Item(i)
            ' Skips the control already made visible and focused in the first pass.
            If ControlCE.SearchKey <> "" And ControlCE.ControlType = eControlType.TextBox And StrComp(ControlCE.Name, ControlNameFocus, CompareMethod.Text) <> 0 Then
                Me.Visible(ControlCE.Name, "") = (StrComp(ControlCE.SearchKey, CType(m_ControlsPage.Item(Page), GoControlPageCE).SearchKey, CompareMethod.Text) = 0)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the 1-based position of SearchKey in m_SearchKeys, ignoring case, or 0 when it is
    ''' absent; the F2 cycling relies on 0 leading to item 1.
    ''' </summary>
    Private Function SearchKeyToIndex(ByVal SearchKey As String) As Integer
        Dim i As Integer
        For i = 1 To m_SearchKeys.Count
            If StrComp(SearchKey, m_SearchKeys.Item(i).ToString, CompareMethod.Text) = 0 Then
                Return i
            End If
        Next
        Return 0
    End Function

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' A ColumnIndex other than 0 takes type, decimals and grouping from that grid column and never
    ''' uppercases. A ColumnIndex of 0 uses the control's own settings. SetTextNumberDecimals runs
    ''' before the decimals value is read, so any change it makes is picked up.
    ''' </summary>
    Private Function ValueToText(ByRef ControlCE As GoControlCE, ByVal Value As Object, ByVal Formatted As Boolean, Optional ByVal RowIndex As Integer = 0, Optional ByVal ColumnIndex As Integer = 0) As String
        Dim Picture As String
        Dim Text As String
        Dim TextNumberDecimalsValue As Integer
        Dim TextNumberGroup As Boolean
        Dim TextUpper As Boolean
        Dim VarType As Integer

        If ColumnIndex <> 0 Then
            If ControlCE.GridColumnItem(ColumnIndex).TextNumberDecimals <> "" Then
                SetTextNumberDecimals(ControlCE, RowIndex, ColumnIndex)
            End If
            VarType = ControlCE.GridColumnItem(ColumnIndex).VarType
            TextNumberDecimalsValue = ControlCE.GridColumnItem(ColumnIndex).TextNumberDecimalsValue
            TextNumberGroup = ControlCE.GridColumnItem(ColumnIndex).TextNumberGroup
            TextUpper = False
        Else
            If ControlCE.TextNumberDecimals <> "" Then
                SetTextNumberDecimals(ControlCE, 0, 0)
            End If
            VarType = ControlCE.VarType
            TextNumberDecimalsValue = ControlCE.TextNumberDecimalsValue
            TextNumberGroup = ControlCE.TextNumberGroup
            TextUpper = ControlCE.TextUpper
        End If

        Select Case VarType
            Case eVarType.VarString
                If Value Is Nothing Then
                    Text = ""
                Else
                    Text = Value.ToString
                End If
                If TextUpper Then Text = Text.ToUpper
            ' Nothing becomes "00000000" and short values are padded with zeros. Characters 7–8,
            ' then 5–6, then 1–4 are joined, so "12345678" shows as "78/56/1234" with a "/"
            ' separator, or "78561234" unformatted.
            Case eVarType.VarDate
                If Value Is Nothing Then
                    Text = "00000000"
                Else
                    Text = Value.ToString.PadRight(8, "0")
                End If
                If Formatted Then
                    Text = Text.Substring(6, 2) & m_DateSeparator & Text.Substring(4, 2) & m_DateSeparator & Text.Substring(0, 4)
                Else
                    Text = Text.Substring(6, 2) & Text.Substring(4, 2) & Text.Substring(0, 4)
                End If
            ' Only characters 5–6 and 1–4 are used: "12345678" gives "56/1234", and the last two
            ' characters are dropped.
            Case eVarType.VarDateShort
                If Value Is Nothing Then
                    Text = "00000000"
                Else
                    Text = Value.ToString.PadRight(8, "0")
                End If
                If Formatted Then
                    Text = Text.Substring(4, 2) & m_DateSeparator & Text.Substring(0, 4)
                Else
                    Text = Text.Substring(4, 2) & Text.Substring(0, 4)
                End If
            ' "##0" always shows at least one integer digit, grouping is added only for formatted
            ' output, and a fixed number of decimals follows. For example, 1234.5 with grouping
            ' and 2 decimals uses "#,##0.00" and gives "1,234.50", with the current culture's
            ' separators.
            Case Else
                Picture = "##0"
                If TextNumberGroup And Formatted Then Picture = "#," & Picture
                If TextNumberDecimalsValue <> 0 Then Picture = Picture & "." & New String("0", TextNumberDecimalsValue)
                Text = Format(Value, Picture)
        End Select

        Return Text

    End Function

    ''' <summary>
    ''' Follows the same rules as ValueToText, but the caller supplies type, decimals and grouping
    ''' directly. Dates always get separators, grouping depends only on NumberGroup, and text is
    ''' never uppercased.
    ''' </summary>
    Public Function FormatText(ByVal VarType As eVarType, ByVal Value As Object, Optional ByVal NumberDecimals As Integer = 0, Optional ByVal NumberGroup As Boolean = False) As String
        Dim Picture As String
        Dim Text As String

        Select Case VarType
            Case eVarType.VarString
                If Value Is Nothing Then
                    Text = ""
                Else
                    Text = Value.ToString
                End If
            Case eVarType.VarDate
                If Value Is Nothing Then
                    Text = "00000000"
                Else
                    Text = Value.ToString.PadRight(8, "0")
                End If
                Text = Text.Substring(6, 2) & m_DateSeparator & Text.Substring(4, 2) & m_DateSeparator & Text.Substring(0, 4)
            Case eVarType.VarDateShort
                If Value Is Nothing Then
                    Text = "00000000"
                Else
                    Text = Value.ToString.PadRight(8, "0")
                End If
                Text = Text.Substring(4, 2) & m_DateSeparator & Text.Substring(0, 4)
            Case Else
                Picture = "##0"
                If NumberGroup Then Picture = "#," & Picture
                If NumberDecimals <> 0 Then Picture = Picture & "." & New String("0", NumberDecimals)
                Text = Format(Value, Picture)
        End Select

        Return Text

    End Function

#End Region

End Class
