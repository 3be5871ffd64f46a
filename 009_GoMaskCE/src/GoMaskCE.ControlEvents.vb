' Wires the native WinForms controls built for the mask (text boxes, check boxes, data grids,
' buttons, tab pages, and picture boxes used as key-function buttons) to the mask's shared logic,
' and offers public helpers that act on controls by name. Each handler finds its GoControlCE entry
' in m_Controls by the sender's Name, then passes it to ControlGotFocus, ControlLostFocus,
' ControlKeyDown, ControlValidating and related routines. Shared flags coordinate the steps:
' m_Closing, set once ClosingValidating passes, turns the LostFocus and Validating handlers here
' into no-ops. m_SelectPageFromFocus stops a page switch made by Focus from refocusing the page's
' first control, and m_ErrorValidating carries a cancelled Validating back to Focus. Each page in
' m_ControlsPage records the first and last control index it holds, with 0 meaning it holds none,
' and painting and page navigation read those ranges.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Partial Public Class GoMaskCE
	Inherits System.Windows.Forms.UserControl

    '**********************************************************************************************
    '                                Public - Private declarations
    '**********************************************************************************************

	'Point separatore decimali
	'Segno di negativo
	'Assegnato dalla funzione Focus e dalle Funzioni Tastiera
	Private m_ActiveControlIndex As Int32
	'Assegnato dalla funzione Focus Forzato TRUE (Evita la Validating)
	Private m_NoValidating As Boolean
	'Impostato per indicare un errore di validating
	Private m_ErrorValidating As Boolean
	'Assegnata dalla funzione Language
	'Collezioni

	'Setta la Funzione Closing
	'Evita la Validating dei controlli
	'Evita i LostFocus dei Controlli
	'La property Closing esce anche togliendo il LostFocus ad un button
	'il LostFocus del K.F. Abandon imposta la Closing a TRUE
	Private m_Closing As Boolean

	'Settata per indicare la SelectPageFromFocus
	Private m_SelectPageFromFocus As Boolean

	''' <summary>
	''' Closing, RowSelected and BarCodeSuffixChanged are raised with local variables that are
	''' checked after the handlers return. GetNumberDecimals, CellFormat and CellPaint pass on the
	''' ByRef arguments that their column-style callbacks receive.
	''' </summary>
	Public Event Closing As ClosingEventHandler
	Public Event RowSelected As RowSelectedEventHandler
	Public Event CurrentCellChanged As CurrentCellChangedEventHandler
	Public Event GetNumberDecimals As GetNumberDecimalsEventHandler
	Public Event CellFormat As CellFormatEventHandler
	Public Event CellPaint As CellPaintEventHandler
	Public Event BarCodeSuffixChanged As BarCodeSuffixChangedEventHandler
	Public Event Click As ClickEventHandler

	''' <summary>
	''' Windows CE native call, used only by cTextBoxSearch_Paint to draw the search button into a
	''' device context; the rectangle is passed by reference as the RECT structure.
	''' </summary>
	Private Declare Ansi Function DrawFrameControl Lib "coredll.dll" (ByVal hDC As IntPtr, <MarshalAs(UnmanagedType.Struct)> ByRef lprc As RECT, ByVal uType As Integer, ByVal uState As Integer) As Integer

    '**********************************************************************************************
    '                                      
    '                          Public Method Integrations
    '
    '                                    ControlReset()
    '                                    ControlEnabled()
    '                                    PageRemove()
    '                                    ClosingValidating()
    '
    '**********************************************************************************************
	Public Sub PageRemove(ByVal Name As String)
		' Removes a page and moves its controls to the page named "", which must exist in
		' m_ControlsPage because every control's page is looked up below. The ranges of all
		' remaining pages are rebuilt from scratch: each is zeroed, then the first control
		' enumerated for a page sets its start and any larger index raises its end. Example: if ""
		' held controls 1 to 2 and the removed page held 3 to 4, page "" afterwards spans 1 to 4.
		Dim cPage As GoControlPageCE
		Dim cControl As GoControlCE

		m_ControlsPage.Remove(Name)
		For	Each cPage In m_ControlsPage
			cPage.ControlStartIndex = 0
			cPage.ControlEndIndex = 0
		Next cPage
	
		'Assegna Page Attuale
		For	Each cControl In m_Controls
			With cControl
				' Page names compare case-insensitively, so a control on "main" is moved when
				' "Main" is removed.
				If StrComp(Name, .Page, CompareMethod.Text) = 0 Then
					.Page = ""
				End If
                ' A start of 0 means no control has been seen for that page yet, so the first one
                ' found becomes its start.
                If CType(m_ControlsPage.Item(.Page), GoControlPageCE).ControlStartIndex = 0 Then
                    CType(m_ControlsPage.Item(.Page), GoControlPageCE).ControlStartIndex = .Index
                End If
                If .Index > CType(m_ControlsPage.Item(.Page), GoControlPageCE).ControlEndIndex Then
                    CType(m_ControlsPage.Item(.Page), GoControlPageCE).ControlEndIndex = .Index
                End If
			End With
		Next cControl
	End Sub

	''' <summary>
	''' Returns True as soon as one control on the named page (matched case-insensitively) is
	''' Visible; when there is no such control, the function's default False is returned.
	''' </summary>
	Public Function PageControlsVisible(ByVal Name As String) As Boolean
		Dim cControl As GoControlCE

		For	Each cControl In m_Controls
			With cControl
                If StrComp(Name, .Page, CompareMethod.Text) = 0 Then
                    If .Visible Then
                        PageControlsVisible = True
                        Exit Function
                    End If
                End If
			End With
		Next cControl
	End Function

	''' <summary>
	''' Runs EventSearchTable for each control on the given page that is not Hidden and has a
	''' SearchTableCommand; the default "" selects controls of page "", which PagePaint draws on the
	''' mask itself.
	''' </summary>
	Public Sub SearchTableControls(Optional ByVal Page As String = "")
		Dim cControl As GoControlCE
		Dim flgOk As Boolean

		For	Each cControl In m_Controls
            With cControl
                If Not .Hidden And StrComp(Page, .Page, CompareMethod.Text) = 0 And Not (.SearchTableCommand = "") Then
                    flgOk = EventSearchTable(cControl)
                End If
            End With
		Next cControl
	End Sub

	Public Sub Focus(ByVal Name As String, Optional ByVal GotFocusEvent As Boolean = False, Optional ByVal CurrentControlName As String = "")
        Dim m_Control As GoControlCE
        Dim strNextName As String = ""
        Dim i As Int32
        Dim cControlPage As GoControlPageCE

        If StrComp(Name, "@NEXTCONTROL", CompareMethod.Text) = 0 Then
            FocusNextControl(CurrentControlName, False)
            Exit Sub
        ElseIf StrComp(Name, "@PREVIOUSCONTROL", CompareMethod.Text) = 0 Then
            FocusPreviousControl(CurrentControlName, False)
            Exit Sub
        ElseIf CType(m_Controls.Item(Name), GoControlCE).ControlWithFocus And CType(m_Controls.Item(Name), GoControlCE).Enabled And CType(m_Controls.Item(Name), GoControlCE).Visible Then
            strNextName = Name
        Else
            ' The scan treats .Index as the control's position in m_Controls, so it walks the
            ' later controls in order up to Count.
            For i = CType(m_Controls.Item(Name), GoControlCE).Index + 1 To m_Controls.Count
                With CType(m_Controls.Item(i), GoControlCE)
                    If .ControlWithFocus And .Enabled And .Visible Then
                        strNextName = .Name
                        Exit For
                    End If
                End With
            Next i
        End If
        ' An empty name means no focusable control exists at or after the requested one.
        If strNextName = "" Then Exit Sub

        m_Control = CType(m_Controls.Item(strNextName), GoControlCE)

        With m_Control
            ' With m_ActiveControlIndex at 0 there is no previous control to compare pages with,
            ' so no page switch is attempted.
            If Not (Me.m_ActiveControlIndex = 0) Then
                If StrComp(.Page, CType(m_Controls.Item(Me.m_ActiveControlIndex), GoControlCE).Page, CompareMethod.Text) <> 0 Then
                    ' Selecting the target's tab page can take focus from the current text box and
                    ' run its Validating. m_SelectPageFromFocus stops SelectedIndexChanged from
                    ' focusing the page's first control. m_ErrorValidating is cleared before and
                    ' read after the switch; if that validation was cancelled, the focus move is
                    ' abandoned.
                    cControlPage = CType(m_ControlsPage.Item(.Page), GoControlPageCE)
                    Me.m_ErrorValidating = False
                    Me.m_SelectPageFromFocus = True
                    ' TabControlIndex picks the TabControl among the mask's own Controls, and
                    ' PageIndex is the tab to select within it.
                    CType(Me.Controls(cControlPage.TabControlIndex), TabControl).SelectedIndex = cControlPage.PageIndex
                    Me.m_SelectPageFromFocus = False
                    If Me.m_ErrorValidating Then
                        Me.m_ErrorValidating = False
                        Exit Sub
                    End If
                End If
            End If
            ' The native control sits in the GoControlCE's Container collection at ControlIndex
            ' and is focused through the type that matches ControlType.
            Select Case .ControlType
                Case eControlType.TextBox
                    CType(CType(CType(.Container, Control.ControlCollection).Item(.ControlIndex), System.Windows.Forms.TextBox), System.Windows.Forms.TextBox).Focus()
                Case eControlType.DataGrid
                    CType(CType(CType(.Container, Control.ControlCollection).Item(.ControlIndex), System.Windows.Forms.DataGrid), System.Windows.Forms.DataGrid).Focus()
                Case eControlType.Button
                    CType(CType(CType(.Container, Control.ControlCollection).Item(.ControlIndex), System.Windows.Forms.Button), System.Windows.Forms.Button).Focus()
            End Select

            ' With GotFocusEvent True, ControlGotFocus is also run here directly, in addition to
            ' what the native GotFocus handler does.
            If GotFocusEvent Then
                ControlGotFocus(m_Control)
            End If
        End With
	End Sub

	''' <summary>
	''' Returns the native WinForms control behind a named GoControlCE, taken from its Container
	''' collection at ControlIndex, so callers can work with it directly.
	''' </summary>
	Public Function GetControl(ByVal Name As String) As Object
		Dim cControl As GoControlCE

		cControl = CType(m_Controls.Item(Name), GoControlCE)
		GetControl = CType(cControl.Container, Control.ControlCollection).Item(cControl.ControlIndex)
	End Function

	''' <summary>
	''' Returns the name of the first control in the page's index range that has ControlWithFocus,
	''' Enabled and Visible set. It returns "" when the page holds no controls (start index 0) or
	''' when none of them qualifies.
	''' </summary>
	Public Function GetNameFirstControlOnPage(ByVal Page As String) As String
		Dim cControl As GoControlCE
		Dim cControlPage As GoControlPageCE
		Dim i As Integer

		GetNameFirstControlOnPage = ""
		cControlPage = CType(m_ControlsPage.Item(Page), GoControlPageCE)
		If cControlPage.ControlStartIndex = 0 Then Exit Function
		For i = cControlPage.ControlStartIndex To cControlPage.ControlEndIndex
			cControl = CType(m_Controls.Item(i), GoControlCE)
			With cControl
				If .ControlWithFocus And .Enabled And .Visible Then
					GetNameFirstControlOnPage = .Name
					Exit Function
				End If
			End With
		Next i
	End Function

    ''' <summary>
    ''' Delegates to the grid's GoControlCE, which resolves the column name to its index.
    ''' </summary>
    Public Function GridColumnIndex(ByVal GridName As String, ByVal ColumnName As String) As Integer
        Return CType(m_Controls.Item(GridName), GoControlCE).GridColumnIndex(ColumnName)
    End Function

    ''' <summary>
    ''' Clears the values of the controls in an index range. StartName defaults to index 1 and
    ''' EndName to the last control, so a call with no arguments resets the whole mask, while an
    ''' EndName indexed before StartName resets nothing. Check boxes become False, and labels, label
    ''' boxes, text boxes and variables get "", False or 0 according to VarType. Other control types
    ''' keep their values.
    ''' </summary>
    Public Sub ControlsReset(Optional ByVal StartName As String = "", Optional ByVal EndName As String = "")
        Dim cControl As GoControlCE
        Dim i As Integer
        Dim ControlStartIndex As Integer
        Dim ControlEndIndex As Integer

        If Not StartName = "" Then
            ControlStartIndex = CType(m_Controls.Item(StartName), GoControlCE).Index
        Else
            ControlStartIndex = 1
        End If
        If Not EndName = "" Then
            ControlEndIndex = CType(m_Controls.Item(EndName), GoControlCE).Index
        Else
            ControlEndIndex = m_Controls.Count
        End If

        For i = ControlStartIndex To ControlEndIndex
            cControl = CType(m_Controls.Item(i), GoControlCE)
            With cControl
                Select Case .ControlType
                    Case eControlType.CheckBox
                        Me.Value(.Name, True, -1, "") = False
                    Case eControlType.Label, eControlType.LabelBox, eControlType.TextBox, eControlType.Variable
                        Select Case cControl.VarType
                            Case eVarType.VarString
                                Me.Value(.Name, True, -1, "") = ""
                            Case eVarType.VarBoolean
                                Me.Value(.Name, True, -1, "") = False
                            Case Else
                                Me.Value(.Name, True, -1, "") = 0
                        End Select
                        ' As after ReadFileDefinitions, the value typed next is looked up again.
                        .ValuePrevious = Nothing

                End Select
            End With
        Next i
    End Sub

    ''' <summary>
    ''' Sets Enabled through the mask's Enabled property for every control from StartName to EndName
    ''' by index; without EndName only StartName changes. Example: with StartName at index 4 and
    ''' EndName at 6, controls 4, 5 and 6 change, while an EndName before StartName changes nothing.
    ''' </summary>
    Public Sub ControlsEnabled(ByVal Enabled As Boolean, ByVal StartName As String, Optional ByVal EndName As String = "")
        Dim cControlStart As GoControlCE
        Dim cControlEnd As GoControlCE
        Dim i As Integer
        Dim ControlStartIndex As Integer
        Dim ControlEndIndex As Integer

        cControlStart = CType(m_Controls.Item(StartName), GoControlCE)
        ControlStartIndex = cControlStart.Index

        If Not EndName = "" Then
            cControlEnd = CType(m_Controls.Item(EndName), GoControlCE)
            ControlEndIndex = cControlEnd.Index
        Else
            ControlEndIndex = ControlStartIndex
        End If

        For i = ControlStartIndex To ControlEndIndex
            Me.Enabled(CType(m_Controls.Item(i), GoControlCE).Name) = Enabled
        Next i
    End Sub

    ''' <summary>
    ''' Raises Closing with a flag that handlers set True to veto. If no handler sets it, m_Closing
    ''' becomes True, after which the LostFocus and Validating handlers here do nothing while the
    ''' mask closes. Returns True when closing was vetoed, and m_Closing is left unchanged in that
    ''' case.
    ''' </summary>
    Public Function ClosingValidating() As Boolean
        Dim ValidatingError As Boolean

        ValidatingError = False
        RaiseEvent Closing(ValidatingError)
        If ValidatingError = False Then
            m_Closing = True
        End If

        ClosingValidating = ValidatingError
    End Function

    ''' <summary>
    ''' Rebinds the grid through EventGridBind only when it has a GridBind setting; otherwise the
    ''' call does nothing.
    ''' </summary>
    Public Sub GridRefresh(ByVal Name As String)
        Dim cControl As GoControlCE

        cControl = CType(m_Controls.Item(Name), GoControlCE)
        If Not cControl.GridBind = "" Then
            EventGridBind(cControl)
        End If
    End Sub

    ''' <summary>
    ''' Redraws the named key function through KeyFunctionDrawState, passing True.
    ''' </summary>
    Public Sub KeyFunctionRedraw(ByVal Name As String)
        Dim cControl As GoControlCE

        cControl = CType(m_Controls.Item(Name), GoControlCE)
        KeyFunctionDrawState(cControl, True)
    End Sub
    ''' <summary>
    ''' Picks the English text when m_Language is "EN" and the Italian text for any other value.
    ''' </summary>
    Public Function GetMessage(ByVal MessageIT As String, ByVal MessageEN As String) As String
        Select Case m_Language
            Case "EN"
                GetMessage = MessageEN
            Case Else
                GetMessage = MessageIT
        End Select
    End Function


    '**********************************************************************************************
    '                                      EVENTI OGGETTO
    '    
    '                                  Disegna le linee della pagina
    '
    '                     Click sull'area bianca provoca la perdita del focus
    '          Tab Control : Evento GotFocus disabilita via codice i KeyFunction del Control
    '                            evento KeyDown intercetta il tasto CTRL su (prev ctrl) 
    '                                evento KeyDown intercetta il tasto CTRL down (next ctrl)
    '                          evento KeyDown intercetta il tasto CTRL up (enter e previous ctrl) 
    '                       evento SelectedIndexChanged per eseguire la FocusFirstControl della page
    '     Text Box : Eventi GotFocus, LostFocus, KeyPress, KeyDown, Validating (validating = No)  
    '                                      TextBoxSearch : evento Click
    '             Check Box : Eventi GotFocus, LostFocus, KeyDown, Click (no sinigifcato nella CE)
    ' DataGrid : Eventi GotFocus, LostFocus, KeyDown, KeyPress, CurrentCellChanged, DobleClick 
    '                                  DataGridColumnStyle : Eventi Format, SetupEditControl
    '                                       Button  : Eventi Click, GotFocus, KeyDown, LostFocus
    '                                Key Function : Evento Paint e provoca il Refresh dei Button
    '
    '**********************************************************************************************
    Private Sub GoMaskCE_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The mask surface is painted as page "", because PagePaint uses "" for any sender that is
        ' not a TabPage.
        PagePaint(sender, e)
    End Sub
    ''' <summary>
    ''' When the TabControl itself gets focus, each key function of its selected page is disabled
    ''' and its picture box refreshed at once, so cKeyFunction_Paint redraws it in the disabled
    ''' colors. Key functions are numbered from 1 to KeyFunctionCount, and each picture box is found
    ''' in the tab page's Controls at its ControlIndex.
    ''' </summary>
    Private Sub cTabControl_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cTabControl As TabControl
        Dim cControlTab As TabPage
        Dim cControlPage As GoControlPageCE
        Dim i As Integer

        cTabControl = CType(sender, TabControl)

        cControlTab = CType(cTabControl.TabPages.Item(cTabControl.SelectedIndex), TabPage)
        cControlPage = CType(m_ControlsPage.Item(cControlTab.Name), GoControlPageCE)

        For i = 1 To cControlPage.KeyFunctionCount
            CType(m_Controls.Item(cControlPage.KeyFunctionItem(i).Name), GoControlCE).Enabled = False
            CType(cControlTab.Controls.Item(cControlPage.KeyFunctionItem(i).ControlIndex), PictureBox).Refresh()
        Next i

    End Sub
    Private Sub cTabControl_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Dim Key As System.Windows.Forms.Keys = e.KeyCode

        Select Case Key
            Case System.Windows.Forms.Keys.Up '(CTRL)
            Case System.Windows.Forms.Keys.Down '(CTRL)
            Case System.Windows.Forms.Keys.Enter '(CTRL up !!)
        End Select
    End Sub
    ''' <summary>
    ''' A tab chosen by the user moves focus to that page's first focusable control. When Focus
    ''' switches the page itself, m_SelectPageFromFocus is set and this step is skipped, so Focus
    ''' can put focus on its own target.
    ''' </summary>
    Private Sub cTabControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cTabControl As TabControl
        Dim cTabPage As TabPage

        If Not m_SelectPageFromFocus Then
            cTabControl = CType(sender, TabControl)
            cTabPage = CType(cTabControl.TabPages.Item(cTabControl.SelectedIndex), TabPage)
            FocusFirstControlPage(cTabPage.Name)
        End If
    End Sub
    Private Sub cTabPage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        PagePaint(sender, e)
    End Sub

    ''' <summary>
    ''' Text boxes, check boxes, grids and buttons all pass their got-focus and key-down events to
    ''' the shared ControlGotFocus and ControlKeyDown with their GoControlCE.
    ''' </summary>
    Private Sub cTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ControlGotFocus(CType(m_Controls.Item(CType(sender, TextBox).Name), GoControlCE))
    End Sub
    ''' <summary>
    ''' Nothing is done while closing. Otherwise the typed text is copied into the GoControlCE's
    ''' Text before ControlLostFocus runs, so that routine works on what the user entered.
    ''' </summary>
    Private Sub cTextBox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cControl As GoControlCE

        If Not m_Closing Then
            cControl = CType(m_Controls.Item(CType(sender, TextBox).Name), GoControlCE)
            cControl.Text = CType(sender, TextBox).Text
            ControlLostFocus(cControl)
        End If
    End Sub
    Private Sub cTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ControlKeyDown(CType(m_Controls.Item(CType(sender, TextBox).Name), GoControlCE), e)
    End Sub
    ''' <summary>
    ''' Handles typed characters in three stages: ControlKeyPress may consume the key, bar-code text
    ''' boxes treat two character codes specially, and everything else is filtered by VarType. Every
    ''' key press clears m_NoValidating, so the next Validating of a text box is carried out again.
    ''' </summary>
    Private Sub cTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim TextBox1 As TextBox
        Dim cControl As GoControlCE
        Dim CodeAfterSuffix As String

        TextBox1 = CType(sender, TextBox)
        cControl = CType(m_Controls.Item(TextBox1.Name), GoControlCE)
        m_NoValidating = False
        If ControlKeyPress(cControl, e) Then Exit Sub
        If cControl.TextBarCode Then
            ' Character code 29 is not kept; an "@" is inserted at the caret and the caret moves
            ' past it. Example: text "ABC" with the caret at 2 becomes "AB@C" with the caret at 3.
            If Asc(e.KeyChar) = 29 Then
                Dim Start As Integer = TextBox1.SelectionStart
                TextBox1.Text = TextBox1.Text.Insert(Start, "@")
                TextBox1.SelectionStart = Start + 1
                e.Handled = True
                Exit Sub
            ElseIf Asc(e.KeyChar) = cControl.TextBarCodeSuffix Then
                ControlToValue(cControl)
                CodeAfterSuffix = ""
                If ControlValidating(cControl, CodeAfterSuffix) Then
                ElseIf Not CodeAfterSuffix = "" Then
                    Focus(CodeAfterSuffix, False, CType(cControl, GoControlCE).Name)
                    e.Handled = True
                    Exit Sub
                End If
                CodeAfterSuffix = ""
                RaiseEvent BarCodeSuffixChanged(cControl.Name, CodeAfterSuffix)
                ControlGotFocus(cControl)
                If Not CodeAfterSuffix = "" Then
                    Focus(CodeAfterSuffix, False, cControl.Name)
                End If
                e.Handled = True
                Exit Sub
            End If
        End If

		' Strings accept every character. Dates accept digits only, so every other key, control
		' keys included, is suppressed. Numbers accept digits, one negative sign and, when
		' decimals are allowed, one decimal separator. Example: with separator "," and text
		' "12,5", another "," is suppressed, while "-" is accepted if the text has none yet.
		Select Case cControl.VarType
            Case eVarType.VarString
            Case eVarType.VarDate, eVarType.VarDateShort
                e.Handled = Not Char.IsDigit(CType(e.KeyChar, Char))
                Return
            Case Else
                If Char.IsDigit(CType(e.KeyChar, Char)) Then Exit Sub
                If e.KeyChar = m_NegativeSign And TextBox1.Text.IndexOf(m_NegativeSign) = -1 Then Exit Sub
                If Not cControl.TextNumberDecimalsValue = 0 Then
                    If e.KeyChar = m_DecimalSeparator And TextBox1.Text.IndexOf(m_DecimalSeparator) = -1 Then Exit Sub
                End If
                e.Handled = True
        End Select

    End Sub
    ''' <summary>
    ''' Runs only while not closing and while m_NoValidating is clear. The text is stored as the
    ''' value and ControlValidating decides the outcome. A True result cancels, which keeps focus in
    ''' the text box and sets m_ErrorValidating for Focus to read. On success, a control name
    ''' returned by ControlValidating receives the focus.
    ''' </summary>
    Private Sub cTextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim cControlFocus As String = ""
        Dim cControl As GoControlCE
        Dim TextBox1 As TextBox

        If Not m_Closing Then
            If Not m_NoValidating Then
                TextBox1 = CType(sender, TextBox)
                cControl = CType(m_Controls.Item(TextBox1.Name), GoControlCE)
                ControlToValue(cControl)
                e.Cancel = ControlValidating(cControl, cControlFocus)
                If e.Cancel Then
                    m_ErrorValidating = True
                Else
                    If Not cControlFocus = "" Then
                        Focus(cControlFocus, False, cControl.Name)
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Draws the picture box that serves as a text box's search button, using the native frame
    ''' drawing whenever a device context is obtained.
    ''' </summary>
    Private Sub cTextBoxSearch_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim PictureBox1 As PictureBox
        Dim hdc As System.IntPtr
        Dim rc As RECT

        PictureBox1 = CType(sender, PictureBox)
        hdc = e.Graphics.GetHdc
        If Not hdc.Equals(IntPtr.Zero) Then
            With rc
                .Left = 0
                .Top = 0
                .Right = PictureBox1.Width
                .Bottom = PictureBox1.Height
            End With
            Try
                DrawFrameControl(hdc, rc, 3, 5)
            Catch ex As DllNotFoundException
                ' coredll.dll is on Windows CE only: elsewhere the same combo button is drawn here.
                e.Graphics.ReleaseHdc(hdc)
                ' The HDC has already been released at this point, which Graphics needs before it
                ' can draw again.
                ControlPaint.DrawComboButton(e.Graphics, 0, 0, PictureBox1.Width, PictureBox1.Height, ButtonState.Normal)
                Exit Sub
            End Try
            e.Graphics.ReleaseHdc(hdc)
        End If
    End Sub
    ''' <summary>
    ''' The picture box's name without its first four characters is the owning control's name, and a
    ''' click acts as pressing "F1" on that control. Example: a picture box named "xxxxCODE"
    ''' triggers F1 for control "CODE".
    ''' </summary>
    Private Sub cTextBoxSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        EventKeyFunction(CType(m_Controls.Item(CType(sender, PictureBox).Name.Substring(4)), GoControlCE), "F1")
    End Sub


    ''' <summary>
    ''' Check box and button clicks both raise the mask's Click event with the native control's
    ''' name.
    ''' </summary>
    Private Sub cCheckBox_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent Click(CType(sender, CheckBox).Name)
    End Sub
    Private Sub cCheckBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ControlGotFocus(CType(m_Controls.Item(CType(sender, CheckBox).Name), GoControlCE))
    End Sub
    Private Sub cCheckBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ControlKeyDown(CType(m_Controls.Item(CType(sender, CheckBox).Name), GoControlCE), e)
    End Sub
    Private Sub cCheckBox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not m_Closing Then
            ControlLostFocus(CType(m_Controls.Item(CType(sender, CheckBox).Name), GoControlCE))
        End If
    End Sub

	''' <summary>
	''' GridSelectCurrentRow runs first, then the host receives the grid name and the new row and
	''' column numbers.
	''' </summary>
	Private Sub cDataGrid_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs)
		Dim cDataGrid As DataGrid
		Dim cControl As GoControlCE

        cDataGrid = CType(sender, DataGrid)
        cControl = CType(m_Controls.Item(CType(sender, DataGrid).Name), GoControlCE)
        GridSelectCurrentRow(cControl)
        RaiseEvent CurrentCellChanged(cControl.Name, cDataGrid.CurrentCell.RowNumber, cDataGrid.CurrentCell.ColumnNumber)

    End Sub
    ''' <summary>
    ''' A double click raises RowSelected only when a row is current; a CurrentRowIndex of -1 means
    ''' no row, and nothing happens. A handler may set Cancel to stop here; otherwise a grid marked
    ''' GridSearch calls EventClose.
    ''' </summary>
    Private Sub cDataGrid_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cDataGrid As DataGrid
        Dim cControl As GoControlCE
        Dim Cancel As Boolean

        cDataGrid = CType(sender, DataGrid)
        cControl = CType(m_Controls.Item(CType(sender, DataGrid).Name), GoControlCE)
        If Not cDataGrid.CurrentRowIndex = -1 Then
            Cancel = False
            RaiseEvent RowSelected(cControl.Name, cDataGrid, Cancel)
            If Cancel Then Exit Sub
            If cControl.GridSearch Then
                EventClose()
            End If
        End If
    End Sub
    Private Sub cDataGrid_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ControlKeyDown(CType(m_Controls.Item(CType(sender, DataGrid).Name), GoControlCE), e)
    End Sub
    ''' <summary>
    ''' Marking Enter and Escape as input keys lets them reach the grid's KeyDown and KeyPress
    ''' handlers, so Enter can select a row in cDataGrid_KeyPress.
    ''' </summary>
    Private Sub cDataGrid_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        ' Mono's DataGrid takes Enter and Escape for itself unless they are input keys.
        If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Escape Then e.IsInputKey = True
    End Sub
    ''' <summary>
    ''' Enter (its key char code equals the Keys.Enter value) follows the same path as a double
    ''' click: RowSelected, a possible Cancel, then EventClose for a GridSearch grid. Other
    ''' characters are left to the grid.
    ''' </summary>
    Private Sub cDataGrid_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim cDataGrid As DataGrid
        Dim cControl As GoControlCE
        Dim Cancel As Boolean

        cDataGrid = CType(sender, DataGrid)
        cControl = CType(m_Controls.Item(CType(sender, DataGrid).Name), GoControlCE)
        Select Case Asc(e.KeyChar)
            Case System.Windows.Forms.Keys.Enter
                If Not cDataGrid.CurrentRowIndex = -1 Then
                    Cancel = False
                    RaiseEvent RowSelected(cControl.Name, cDataGrid, Cancel)
                    If Cancel Then Exit Sub
                    If cControl.GridSearch Then
                        EventClose()
                    End If
                End If
        End Select
    End Sub
    Private Sub cDataGrid_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ControlGotFocus(CType(m_Controls.Item(CType(sender, DataGrid).Name), GoControlCE))
    End Sub
    Private Sub cDataGrid_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not m_Closing Then
            ControlLostFocus(CType(m_Controls.Item(CType(sender, DataGrid).Name), GoControlCE))
        End If
    End Sub
    ''' <summary>
    ''' Resolves a column's decimals setting for one row. A numeric setting is used directly as the
    ''' count, so "2" gives 2. Otherwise the setting is split at colons to find a column name and a
    ''' row value, and the host then fills TextNumberDecimalsValue through GetNumberDecimals.
    ''' </summary>
    Private Sub cDataGridColumnStyle_GetNumberDecimals(ByVal Name As String, ByVal RowIndex As Integer, ByRef TextNumberDecimals As String, ByRef TextNumberDecimalsValue As Integer)
        Dim Controls() As String
        Dim i As Integer
        Dim ControlColumn As String
        Dim ControlRow As String

        If IsNumericExt(TextNumberDecimals) Then
            TextNumberDecimalsValue = Integer.Parse(TextNumberDecimals)
            Exit Sub
        End If

        ' A non-numeric setting must contain at least one colon, because the second part is read
        ' whenever there are not exactly three parts. With three parts the first part is the
        ' column and the row value is read through Value with this grid, RowIndex and the third
        ' part, leaving the middle part unused. Otherwise the row value comes from the control
        ' named by the second part.
        With TextNumberDecimals
            Controls = .Split(CChar(":"))
            i = UBound(Controls)
            If i = 2 Then
                ControlColumn = Controls(0).Trim()
                ControlRow = CStr(Value(Name, True, RowIndex, Controls(2).Trim()))
            Else
                ControlColumn = Controls(0).Trim()
                ControlRow = CStr(Value(Controls(1).Trim(), True, -1, ""))
            End If
        End With
        RaiseEvent GetNumberDecimals(Name, ControlColumn, ControlRow, TextNumberDecimalsValue)
    End Sub
    ''' <summary>
    ''' Passes the column style's ByRef text and row arguments on to the host's CellFormat handlers.
    ''' </summary>
    Private Sub cDataGridColumnStyle_CellFormat(ByVal GridName As String, ByVal ColumnName As String, ByRef TextData As String, ByRef RowData As DataRowView)
        RaiseEvent CellFormat(GridName, ColumnName, TextData, RowData)
    End Sub
    ''' <summary>
    ''' Passes the column style's ByRef colors and font settings on to the host's CellPaint
    ''' handlers.
    ''' </summary>
    Private Sub cDataGridColumnStyle_CellPaint(ByVal GridName As String, ByVal ColumnName As String, ByRef BackColor As System.Drawing.Color, ByRef ForeColor As System.Drawing.Color, ByRef TextFontSize As Single, ByRef TextFontStyle As System.Drawing.FontStyle, ByRef RowData As DataRowView)
        RaiseEvent CellPaint(GridName, ColumnName, BackColor, ForeColor, TextFontSize, TextFontStyle, RowData)
    End Sub

    Private Sub cButton_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent Click(CType(sender, Button).Name)
    End Sub
    Private Sub cButton_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ControlKeyDown(CType(m_Controls.Item(CType(sender, Button).Name), GoControlCE), e)
    End Sub
    Private Sub cButton_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ControlGotFocus(CType(m_Controls.Item(CType(sender, Button).Name), GoControlCE))
    End Sub
    ''' <summary>
    ''' Unless closing, the button's colors are set back to the BackColor and ForeColor stored in
    ''' its GoControlCE.
    ''' </summary>
    Private Sub cButton_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim cButton As Button
        Dim cControl As GoControlCE

        If Not m_Closing Then
            cButton = CType(sender, Button)
            cControl = CType(m_Controls.Item(CType(sender, Button).Name), GoControlCE)
            cButton.BackColor = cControl.BackColor
            cButton.ForeColor = cControl.ForeColor
        End If
    End Sub
    ''' <summary>
    ''' Draws a key-function button: a one-pixel border, a filled inner area, the key code centred
    ''' in the top half and the caption centred in the bottom half. Enabled key functions use the
    ''' label colors and disabled ones the plain ForeColor and BackColor, so disabling one and
    ''' calling Refresh changes how it looks.
    ''' </summary>
    Private Sub cKeyFunction_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim posY As Int32
        Dim posX As Int32
        Dim PictureBox1 As PictureBox
        Dim cControl As GoControlCE
        Dim BrushText1 As SolidBrush
        Dim BrushBack As SolidBrush
        Dim Pen1 As Pen
        Dim SizeF As New SizeF

        PictureBox1 = CType(sender, PictureBox)
        cControl = CType(m_Controls.Item(PictureBox1.Name), GoControlCE)

        Pen1 = New Pen(cControl.BorderColor, 1)
        BrushText1 = New SolidBrush(CType(IIf(cControl.Enabled, cControl.LabelForeColor, cControl.ForeColor), Color))
        BrushBack = New SolidBrush(CType(IIf(cControl.Enabled, cControl.LabelBackColor, cControl.BackColor), Color))

        ' Width - 1 and Height - 1 are used because DrawRectangle covers one pixel more than the
        ' size it is given; the fill starts at 1 so the border stays visible.
        e.Graphics.DrawRectangle(Pen1, 0, 0, PictureBox1.Width - 1, PictureBox1.Height - 1)

        e.Graphics.FillRectangle(BrushBack, 1, 1, PictureBox1.Width - 2, PictureBox1.Height - 2)

        SizeF = e.Graphics.MeasureString(cControl.KeyCode, cControl.Font)
        ' Example for a 60 by 40 box and text 20 wide and 14 high: posX = (60 - 20) \ 2 = 20 and
        ' posY = (20 - 14) \ 2 + 2 = 5.
        posY = (PictureBox1.Height \ 2 - CInt(SizeF.Height)) \ 2 + 2
        posX = (PictureBox1.Width - CInt(SizeF.Width)) \ 2
        e.Graphics.DrawString(cControl.KeyCode, cControl.Font, BrushText1, posX, posY)

        SizeF = e.Graphics.MeasureString(cControl.Text, cControl.Font)

        ' Centres the text again, this time inside the lower half, shifted by half the height less
        ' one; for the same box and text, posY = (20 - 14) \ 2 + 20 - 1 = 22.
        posY = (PictureBox1.Height \ 2 - CInt(SizeF.Height)) \ 2 + PictureBox1.Height \ 2 - 1
        posX = (PictureBox1.Width - CInt(SizeF.Width)) \ 2
        e.Graphics.DrawString(cControl.Text, cControl.Font, BrushText1, posX, posY)
        Pen1.Dispose()
        BrushText1.Dispose()
        BrushBack.Dispose()
    End Sub
    ''' <summary>
    ''' A key-function click acts on the control that last became active, found through
    ''' m_ActiveControlIndex, with the clicked key's KeyCode; that index must point to a registered
    ''' control when a key function is clicked.
    ''' </summary>
    Private Sub cKeyFunction_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        EventKeyFunction(CType(m_Controls.Item(m_ActiveControlIndex), GoControlCE), CType(m_Controls.Item(CType(sender, PictureBox).Name), GoControlCE).KeyCode)
    End Sub
    ''' <summary>
    ''' Draws the decorations of one page: a TabPage sender selects the page by its name, and any
    ''' other sender paints page "". A page with start index 0 holds no controls and draws nothing.
    ''' Only visible controls whose page matches are drawn, because the range is bounded only by
    ''' indexes and other pages' controls may fall inside it.
    ''' </summary>
    Private Sub PagePaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim cTabPage As String
        Dim cControl As GoControlCE
        Dim PenLabelBox As System.Drawing.Pen
        Dim PenTextBox As System.Drawing.Pen
        Dim PenDataGrid As System.Drawing.Pen
        Dim PenLine As System.Drawing.Pen
        Dim i As Integer
        Dim ii As Integer

        If TypeOf sender Is TabPage Then
            cTabPage = CType(sender, TabPage).Name
        Else
            cTabPage = ""
        End If
        If CType(m_ControlsPage.Item(cTabPage), GoControlPageCE).ControlStartIndex = 0 Then Exit Sub

        For i = CType(m_ControlsPage.Item(cTabPage), GoControlPageCE).ControlStartIndex To CType(m_ControlsPage.Item(cTabPage), GoControlPageCE).ControlEndIndex
            cControl = CType(m_Controls.Item(i), GoControlCE)
            If StrComp(cControl.Page, cTabPage, CompareMethod.Text) = 0 And cControl.Visible Then
                Select Case cControl.ControlType
                    ' Label boxes get a border around their text area and, when TableIndex is not
                    ' -1, a second frame around their table area; with no table, Continue For
                    ' moves on to the next control.
                    Case eControlType.LabelBox
                        PenLabelBox = New Pen(cControl.BorderColor, 1)
                        e.Graphics.DrawRectangle(PenLabelBox, cControl.TextLeft, cControl.TextTop, cControl.TextWidth - 1, cControl.TextHeight - 1)
                        PenLabelBox.Dispose()
                        If cControl.TableIndex = -1 Then Continue For
                        PenLabelBox = New Pen(cControl.TableBorderColor, 1)
                        e.Graphics.DrawRectangle(PenLabelBox, cControl.TableLeft, cControl.TableTop, cControl.TableWidth, cControl.TableHeight)
                        PenLabelBox.Dispose()
                    ' Text boxes draw only their table frame, and only when TableIndex is not -1.
                    Case eControlType.TextBox
                        If cControl.TableIndex = -1 Then Continue For
                        PenTextBox = New Pen(cControl.TableBorderColor, 1)
                        e.Graphics.DrawRectangle(PenTextBox, cControl.TableLeft, cControl.TableTop, cControl.TableWidth, cControl.TableHeight)
                        PenTextBox.Dispose()
                    ' Grids draw a frame around each visible column whose Position is Bottom, one
                    ' pixel shorter than the column's Height.
                    Case eControlType.DataGrid
                        PenDataGrid = New Pen(cControl.BorderColor, 1)
                        For ii = 1 To cControl.GridColumnsCount
                            If cControl.GridColumnItem(ii).Visible Then
                                Select Case cControl.GridColumnItem(ii).Position
                                    Case ePosition.Bottom
                                        e.Graphics.DrawRectangle(PenDataGrid, cControl.GridColumnItem(ii).TextLeft, cControl.GridColumnItem(ii).Top, cControl.GridColumnItem(ii).Width, cControl.GridColumnItem(ii).Height - 1)
                                End Select
                            End If
                        Next
                        PenDataGrid.Dispose()
                    ' Width and Height act as offsets from Left and Top, so a line can run in any
                    ' direction; for example, Left 10, Top 20, Width 100 and Height 0 give a
                    ' horizontal line from (10,20) to (110,20).
                    Case eControlType.Line
                        PenLine = New Pen(cControl.BorderColor, cControl.BorderWidth)
                        e.Graphics.DrawLine(PenLine, cControl.Left, cControl.Top, cControl.Left + cControl.Width, cControl.Top + cControl.Height)
                        PenLine.Dispose()
                End Select
            End If
        Next
    End Sub
End Class
