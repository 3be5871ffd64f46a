' Turns the control descriptors in m_Controls and the pages in m_ControlsPage into real Windows
' Forms controls, in a fixed order of passes. Hidden descriptors are first neutralised and pages
' are sized. When there is more than one page, a TabControl with one TabPage per extra page is
' built. Defaults, page columns, measured sizes and the Top, Left and size texts are then resolved
' in place on the descriptors, each pass reading what the earlier ones wrote and sharing one
' Graphics object for text measurement. Only after that Graphics is disposed are the controls
' created, added to their page's container and their collection positions stored back on the
' descriptors.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.xml
Imports System.Drawing.Printing

Partial Public Class GoMaskCE
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Needs m_Controls, m_ControlsPage and m_FontPack filled beforehand. The font pack must have
    ''' at least nine comma-separated fields, page 1 must exist, and every Page name used by a
    ''' descriptor, including the empty one, must be a key of m_ControlsPage, since each is looked
    ''' up by name. Nothing here removes existing child controls, so a second call adds a second set
    ''' of Windows Forms controls.
    ''' </summary>
    Public Sub InitializeControls()

        Dim objControl As GoControlCE
        Dim strFontFace As String
        Dim sngFontLabelSize As Single
        Dim sngFontTextSize As Single
        Dim sngFontGridSize As Single
        Dim sngFontLabelBoxSize As Single
        Dim sngFontButtonSize As Single
        Dim sngFontCheckBoxSize As Single
        Dim grpPage As GoControlPageCE
        Dim strPage As String
        Dim intIndex As Integer
        Dim ctlControlsGroup As System.Windows.Forms.Control.ControlCollection
        Dim Graphics As System.Drawing.Graphics
        Dim sizSize As System.Drawing.SizeF
        Dim intMaxLength As Integer
        Dim intCounter As Integer
        Dim intCounter2 As Integer
        Dim intCounter3 As Integer
        Dim intMaxWidth As Integer
        Dim intMaxColumnWidth As Integer
        Dim objPreviousControl As GoControlCE
        Dim intLeft As Integer
        Dim intTop As Integer
        Dim intNumberRows As Integer
        Dim intPageLeftSpace As Integer

        ' Raised at the start and not cleared anywhere in this method, so code that reads
        ' m_InitializeControls sees it set through every pass, including while controls are
        ' created and their handlers attached.
        m_InitializeControls = True

        ' Only fields 2 to 8 of the comma-separated font pack are read, counted from zero: the
        ' face name, then the sizes for labels, text, grids, label boxes, buttons and check boxes.
        ' Each size string is converted to Single implicitly, so a missing field or a non-numeric
        ' size makes this method throw before any layout is done.
        strFontFace = m_FontPack.Split(",")(2)
        sngFontLabelSize = m_FontPack.Split(",")(3)
        sngFontTextSize = m_FontPack.Split(",")(4)
        sngFontGridSize = m_FontPack.Split(",")(5)
        sngFontLabelBoxSize = m_FontPack.Split(",")(6)
        sngFontButtonSize = m_FontPack.Split(",")(7)
        sngFontCheckBoxSize = m_FontPack.Split(",")(8)

        ' This Graphics is used only for MeasureString in the layout passes and is disposed right
        ' after the bounds pass, so any new measuring has to be placed before that Dispose.
        Graphics = Me.CreateGraphics

        ' intIndex is the running TabIndex. The TabControl takes 0, and text boxes and check boxes
        ' take the next value in m_Controls order. Label boxes also advance it without assigning
        ' it to anything.
        intIndex = 0

        ' Remove hidden controls
        For Each objControl In m_Controls
            ' A hidden descriptor becomes a Variable on the first page, with every layout text and
            ' search setting listed here cleared and the control disabled. No later pass positions
            ' or creates a Variable, so it gets no rectangle and no Windows Forms control.
            With objControl
                If .Hidden Then
                    .ControlType = eControlType.Variable
                    .Page = ""
                    .TopText = ""
                    .LeftText = ""
                    .HeightText = ""
                    .WidthText = ""
                    .LabelWidthText = ""
                    .TextWidthText = ""
                    .TableHeightText = ""
                    .TableWidthText = ""
                    .HeightText = ""
                    .SearchKey = ""
                    .GridBind = ""
                    .SearchGridCommand = ""
                    .SearchTableCommand = ""
                    .Enabled = False
                    .Visible = False
                End If
            End With
        Next

        ' Set default form size

        grpPage = m_ControlsPage.Item(1)

        ' Page 1 of m_ControlsPage is the user control's own surface. It takes the full height and
        ' the width less two pixels, and these page sizes are the limits that controls on it are
        ' later clipped to.
        grpPage.Height = Me.Height
        grpPage.Width = Me.Width - 2

        grpPage = Nothing

        ' Define TabControl

        If m_ControlsPage.Count > 1 Then

            ' With a single page no TabControl exists and every control goes straight into
            ' Me.Controls. With more pages, pages 2 onward become tabs while page 1 stays on the
            ' user control itself.
            Dim cTabControl As New System.Windows.Forms.TabControl

            With cTabControl
                ' The tab control spans the full width. Its height is m_TabControlHeight when that
                ' is nonzero, otherwise the full height of the user control.
                .Bounds = New System.Drawing.Rectangle(0, 0, Me.Width, IIf(m_TabControlHeight <> 0, m_TabControlHeight, Me.Height))
                ' TabIndex 0 puts the tab control before every field in the tab order.
                .TabIndex = intIndex
            End With

            AddHandler cTabControl.GotFocus, AddressOf cTabControl_GotFocus
            AddHandler cTabControl.KeyDown, AddressOf cTabControl_KeyDown
            AddHandler cTabControl.SelectedIndexChanged, AddressOf cTabControl_SelectedIndexChanged

            Me.Controls.Add(cTabControl)
            ' m_TabControlIndex is read right after Add, so it is the tab control's position in
            ' Me.Controls. Each tab page descriptor below stores the same position for the
            ' creation pass.
            m_TabControlIndex = Me.Controls.Count - 1

            intIndex += 1

            ' Define tab pages

            Dim intCounterPage As Integer
            Dim cTabPage As System.Windows.Forms.TabPage

            ' Page n of m_ControlsPage becomes tab n - 2, so page 2 is the first tab and the order
            ' of the page collection sets the order of the tabs.
            For intCounterPage = 2 To m_ControlsPage.Count

                Dim pge As GoControlPageCE = m_ControlsPage.Item(intCounterPage)

                cTabPage = New System.Windows.Forms.TabPage
                ' The TabPage joins the tab control before its name and text are set. Its position
                ' in cTabControl.Controls is what TabPageIndex records below.
                cTabControl.Controls.Add(cTabPage)
                With cTabPage
                    .Name = pge.Name
                    .Text = pge.Text
                    .BackColor = m_BackColor
                End With
                With pge
                    ' PageIndex and TabPageIndex both come out as intCounterPage - 2, because
                    ' exactly one TabPage is added per step. TabControlIndex is Me.Controls.Count
                    ' - 1, which is still the tab control because nothing else is added to
                    ' Me.Controls in this loop. The creation pass uses TabControlIndex and
                    ' PageIndex together to reach the TabPage's Controls collection.
                    .PageIndex = intCounterPage - 2
                    .TabPageIndex = cTabControl.Controls.Count - 1
                    .TabControlIndex = Me.Controls.Count - 1
                End With
                AddHandler cTabPage.Paint, AddressOf cTabPage_Paint

                With m_ControlsPage.Item(intCounterPage)
                    ' Each tab page's usable size is the TabControl's display rectangle less 24
                    ' pixels of height, and these sizes become the limits for the controls on that
                    ' tab. Example: a display rectangle of 240 by 260 gives a page of 240 by 236.
                    .Height = cTabControl.DisplayRectangle.Height - 24
                    .Width = cTabControl.DisplayRectangle.Width
                End With

            Next intCounterPage

        End If

        ' Apply Standard Bounds

        For Each objControl In m_Controls

            With objControl

                ' Set Left

                intPageLeftSpace = IIf(.Page <> "", 0, 1)

                ' Defaults pass. A zero Top becomes 3 and a zero Left becomes the page margin.
                ' Fonts that are Nothing and colours that are Color.Empty are filled from the font
                ' pack or fixed colours, so every value already set on a descriptor is kept here.
                Select Case .ControlType

                    ' No later pass positions or creates this type.
                    Case eControlType.Variable

                        .Visible = False

                    Case eControlType.Label

                        If .Top = 0 Then
                            .Top = 3
                        End If

                        If .Left = 0 Then
                            .Left = intPageLeftSpace
                        End If

                        ' A Label takes the text size from the pack. The label size is used for
                        ' the captions of label boxes, text boxes and grids.
                        If .Font Is Nothing Then
                            .Font = New Font(strFontFace, sngFontTextSize, FontStyle.Regular)
                        End If

                        If .BackColor = Color.Empty Then
                            .BackColor = SystemColors.Window
                        End If

                        If .ForeColor = Color.Empty Then
                            .ForeColor = SystemColors.WindowText
                        End If

                        If .BorderColor = Color.Empty Then
                            .BorderColor = SystemColors.WindowText
                        End If

                    ' LabelBox and TextBox share their defaults. Font is for the value, LabelFont
                    ' for the caption and TableFont for the table label beside or under the value,
                    ' each built from its own font pack size.
                    Case eControlType.LabelBox, eControlType.TextBox

                        If .Top = 0 Then
                            .Top = 3
                        End If

                        If .Left = 0 Then
                            .Left = intPageLeftSpace
                        End If

                        If .Font Is Nothing Then
                            .Font = New Font(strFontFace, sngFontTextSize, FontStyle.Regular)
                        End If

                        If .BackColor = Color.Empty Then
                            .BackColor = SystemColors.Window
                        End If

                        If .ForeColor = Color.Empty Then
                            .ForeColor = SystemColors.WindowText
                        End If

                        If .BorderColor = Color.Empty Then
                            .BorderColor = SystemColors.WindowText
                        End If

                        If .LabelFont Is Nothing Then
                            .LabelFont = New Font(strFontFace, sngFontLabelSize, FontStyle.Regular)
                        End If

                        If .LabelBackColor = Color.Empty Then
                            .LabelBackColor = SystemColors.Control
                        End If

                        If .LabelForeColor = Color.Empty Then
                            .LabelForeColor = SystemColors.WindowText
                        End If

                        If .TableFont Is Nothing Then
                            .TableFont = New Font(strFontFace, sngFontGridSize, FontStyle.Regular)
                        End If

                        If .TableBackColor = Color.Empty Then
                            .TableBackColor = Color.FromArgb(45, 137, 239)
                        End If

                        If .TableForeColor = Color.Empty Then
                            .TableForeColor = Color.White
                        End If

                        If .TableBorderColor = Color.Empty Then
                            .TableBorderColor = Color.SlateGray
                        End If

                    ' Check boxes default to the Control system colour, while text fields default
                    ' to Window.
                    Case eControlType.CheckBox

                        If .Top = 0 Then
                            .Top = 3
                        End If

                        If .Left = 0 Then
                            .Left = intPageLeftSpace
                        End If

                        If .Font Is Nothing Then
                            .Font = New Font(strFontFace, sngFontTextSize, FontStyle.Regular)
                        End If

                        If .BackColor = Color.Empty Then
                            .BackColor = SystemColors.Control
                        End If

                        If .ForeColor = Color.Empty Then
                            .ForeColor = SystemColors.WindowText
                        End If

                    Case eControlType.DataGrid

                        If .Top = 0 Then
                            .Top = 3
                        End If

                        If .Left = 0 Then
                            .Left = intPageLeftSpace
                        End If

                        ' The grid body uses the label-box size from the pack, and its captions
                        ' use the label size.
                        If .Font Is Nothing Then
                            .Font = New Font(strFontFace, sngFontLabelBoxSize, FontStyle.Regular)
                        End If

                        If .BackColor = Color.Empty Then
                            .BackColor = SystemColors.Window
                        End If

                        If .ForeColor = Color.Empty Then
                            .ForeColor = SystemColors.WindowText
                        End If

                        If .BorderColor = Color.Empty Then
                            .BorderColor = SystemColors.WindowText
                        End If

                        If .LabelFont Is Nothing Then
                            .LabelFont = New Font(strFontFace, sngFontLabelSize, FontStyle.Regular)
                        End If

                        If .LabelBackColor = Color.Empty Then
                            .LabelBackColor = SystemColors.Control
                        End If

                        If .LabelForeColor = Color.Empty Then
                            .LabelForeColor = SystemColors.WindowText
                        End If

                        If .HeaderBackColor = Color.Empty Then
                            .HeaderBackColor = Color.RoyalBlue
                        End If

                        If .HeaderForeColor = Color.Empty Then
                            .HeaderForeColor = Color.White
                        End If

                        If .SelectBackColor = Color.Empty Then
                            .SelectBackColor = Color.OrangeRed
                        End If

                        If .SelectForeColor = Color.Empty Then
                            .SelectForeColor = Color.White
                        End If

                        ' Visible grid columns whose TextAlign is still 0 are aligned by type: the
                        ' three numeric types go right and every other type goes left. Columns are
                        ' numbered from 1.
                        For intCounter = 1 To .GridColumnsCount

                            If .GridColumnItem(intCounter).Visible Then

                                If .GridColumnItem(intCounter).TextAlign = 0 Then

                                    Select Case .GridColumnItem(intCounter).VarType

                                        Case eVarType.VarNumberInt16, eVarType.VarNumberInt32, eVarType.VarNumberDecimal
                                            .GridColumnItem(intCounter).TextAlign = ePosition.Right

                                        Case Else
                                            .GridColumnItem(intCounter).TextAlign = ePosition.Left

                                    End Select

                                End If

                            End If

                        Next intCounter

                    Case eControlType.Button

                        If .Top = 0 Then
                            .Top = 3
                        End If

                        If .Left = 0 Then
                            .Left = intPageLeftSpace
                        End If

                        ' This Button_Width default does not last. The sizing pass below sets
                        ' every button to 70 by 25, so after that only WidthText and HeightText
                        ' can change a button's size.
                        If .Width = 0 Then
                            .Width = Button_Width
                        End If

                        If .Font Is Nothing Then
                            .Font = New Font(strFontFace, sngFontButtonSize, FontStyle.Regular)
                        End If

                        If .BackColor = Color.Empty Then
                            .BackColor = m_BackColor
                        End If

                        If .ForeColor = Color.Empty Then
                            .ForeColor = SystemColors.WindowText
                        End If

                        If .SelectBackColor = Color.Empty Then
                            .SelectBackColor = Color.Yellow
                        End If

                        If .SelectForeColor = Color.Empty Then
                            .SelectForeColor = SystemColors.WindowText
                        End If

                    Case eControlType.KeyFunction

                        If .Top = 0 Then
                            .Top = 3
                        End If

                        ' Key functions get no Left default here. The bounds pass places each one
                        ' after a preceding key function instead.
                        If .Height = 0 Then
                            .Height = KeyFunction_Height
                        End If

                        If .Font Is Nothing Then
                            .Font = New Font(strFontFace, sngFontCheckBoxSize, FontStyle.Regular)
                        End If

                        If .BackColor = Color.Empty Then
                            .BackColor = Color.White
                        End If

                        If .ForeColor = Color.Empty Then
                            .ForeColor = Color.Gray
                        End If

                        If .BorderColor = Color.Empty Then
                            .BorderColor = Color.DarkBlue
                        End If

                        If .LabelBackColor = Color.Empty Then
                            .LabelBackColor = Color.DarkOrange
                        End If

                        If .LabelForeColor = Color.Empty Then
                            .LabelForeColor = Color.White
                        End If

                        ' Each key function is registered on its page with its name and key code.
                        ' The bounds pass divides the page width by the number of registrations,
                        ' so this registration must happen before that pass.
                        m_ControlsPage.Item(.Page).KeyFunctionAdd(New GoControlPageKeyFunctionCE(.Name, .KeyCode, 0))

                    Case eControlType.Line

                        If .Top = 0 Then
                            .Top = 3
                        End If

                        If .Left = 0 Then
                            .Left = intPageLeftSpace
                        End If

                        If .BorderColor = Color.Empty Then
                            .BorderColor = Color.Black
                        End If

                        ' For a numeric property, Nothing compares as zero, so an unset border
                        ' width becomes one pixel.
                        If .BorderWidth = Nothing Then
                            .BorderWidth = 1
                        End If

                End Select

            End With

        Next

        ' Page columns are resolved before any control is placed, because the bounds pass reads
        ' ColumnLeft, ColumnWidth and ColumnLabelWidth through negative Left, TableWidth and
        ' LabelWidth values. Numeric texts are parsed, and anything else goes to
        ' GetControlBoundsFromString with the page name.
        For Each grpPage In m_ControlsPage

            With grpPage

                ' Set column left

                For intCounter = 1 To .ColumnLeftTextCount

                    If IsNumericExt(grpPage.ColumnLeftText(intCounter)) Then
                        grpPage.ColumnLeft(intCounter) = Int32.Parse(grpPage.ColumnLeftText(intCounter))
                    Else
                        grpPage.ColumnLeft(intCounter) = GetControlBoundsFromString(grpPage.ColumnLeftText(intCounter), grpPage.Name)
                    End If

                Next intCounter

                ' Set column width

                For intCounter = 1 To .ColumnWidthTextCount

                    If IsNumericExt(grpPage.ColumnWidthText(intCounter)) Then
                        grpPage.ColumnWidth(intCounter) = Int32.Parse(grpPage.ColumnWidthText(intCounter))
                    Else
                        grpPage.ColumnWidth(intCounter) = GetControlBoundsFromString(grpPage.ColumnWidthText(intCounter), grpPage.Name)
                    End If

                Next intCounter

                ' Set column label width

                For intCounter = 1 To .ColumnLabelWidthTextCount

                    ' SPRING makes a column's label width fit its widest caption. It scans the
                    ' page's descriptors from ControlStartIndex to ControlEndIndex and keeps the
                    ' largest measured width plus 3. Example: for column 2, a text box with
                    ' LabelWidthText "-2" and a caption measuring 57.4 pixels gives 57 + 3 = 60,
                    ' unless another caption is wider.
                    Select Case grpPage.ColumnLabelWidthText(intCounter).ToUpper

                        Case "SPRING"
                            grpPage.ColumnLabelWidth(intCounter) = 0

                            ' When the page has no start index set, the scan is skipped and the
                            ' SPRING column keeps width 0.
                            If grpPage.ControlStartIndex <> Nothing Then

                                For intCounter2 = grpPage.ControlStartIndex To grpPage.ControlEndIndex

                                    objControl = m_Controls.Item(intCounter2)

                                    Select Case objControl.ControlType

                                        Case eControlType.LabelBox, eControlType.TextBox

                                            ' Only label boxes and text boxes with both a caption
                                            ' and a LabelWidthText are measured. That text must be
                                            ' the negative column number, so "-2" belongs to
                                            ' column 2, and a positive or named width is ignored
                                            ' here.
                                            If objControl.LabelText <> "" And objControl.LabelWidthText <> "" Then

                                                If IsNumericExt(objControl.LabelWidthText) Then

                                                    If intCounter = -(Int32.Parse((objControl.LabelWidthText))) Then

                                                        sizSize = Graphics.MeasureString(objControl.LabelText, objControl.LabelFont)

                                                        If (CType(sizSize.Width, Int32) + 3) > grpPage.ColumnLabelWidth(intCounter) Then
                                                            grpPage.ColumnLabelWidth(intCounter) = CType(sizSize.Width, Int32) + 3
                                                        End If

                                                    End If

                                                End If

                                            End If

                                        ' For a grid, only columns laid out below it with a
                                        ' caption and a LabelWidth equal to minus this column
                                        ' number count. They are measured in the grid's LabelFont.
                                        Case eControlType.DataGrid

                                            For intCounter3 = 1 To objControl.GridColumnsCount

                                                With objControl.GridColumnItem(intCounter3)

                                                    If .Position = ePosition.Bottom And .LabelWidth = -intCounter And .LabelText <> "" Then

                                                        sizSize = Graphics.MeasureString(.LabelText, objControl.LabelFont)

                                                        If (CType(sizSize.Width, Int32) + 3) > grpPage.ColumnLabelWidth(intCounter) Then
                                                            grpPage.ColumnLabelWidth(intCounter) = CType(sizSize.Width, Int32) + 3
                                                        End If

                                                    End If

                                                End With

                                            Next intCounter3

                                    End Select

                                Next intCounter2

                            End If

                        ' A fixed column label width is either a number or an expression resolved
                        ' against the page by name.
                        Case Else
                            If IsNumericExt(grpPage.ColumnLabelWidthText(intCounter)) Then
                                grpPage.ColumnLabelWidth(intCounter) = Int32.Parse(grpPage.ColumnLabelWidthText(intCounter))
                            Else
                                grpPage.ColumnLabelWidth(intCounter) = GetControlBoundsFromString(grpPage.ColumnLabelWidthText(intCounter), grpPage.Name)
                            End If

                    End Select

                Next intCounter

            End With

        Next grpPage

        ' Set Height & Width

        For Each objControl In m_Controls

            With objControl

                ' Sizing pass: each descriptor's natural size is measured from its font and
                ' expected text length. For label boxes and text boxes the result goes only into
                ' TextHeight and TextWidth. The bounds pass later combines these with caption and
                ' table into Height and Width.
                Select Case .ControlType

                    Case eControlType.Label

                        ' The measured length is TextMaxLengthBox if set, else TextMaxLength, else
                        ' one character. Strings are sized with W and other types with 9. Example:
                        ' a string label with TextMaxLength 10 is measured as ten W characters,
                        ' and height and width each get 3 pixels of padding.
                        intMaxLength = 0

                        If .TextMaxLengthBox <> 0 Then
                            intMaxLength = .TextMaxLengthBox
                        Else
                            If .TextMaxLength <> 0 Then
                                intMaxLength = .TextMaxLength
                            Else
                                intMaxLength = 1
                            End If
                        End If

                        sizSize = Graphics.MeasureString(New String(CType(IIf(.VarType = eVarType.VarString, "W", "9"), Char), intMaxLength), .Font)

                        .Height = sizSize.Height + 3
                        .Width = sizSize.Width + 3

                    Case eControlType.LabelBox, eControlType.TextBox

                        ' Text fields are sized the same way, with 7 pixels of padding. There is
                        ' no one-character fallback here, so with both lengths zero an empty
                        ' string is measured.
                        intMaxLength = CType(IIf(.TextMaxLengthBox <> 0, .TextMaxLengthBox, .TextMaxLength), Long)

                        sizSize = Graphics.MeasureString(New String(CType(IIf(.VarType = eVarType.VarString, "W", "9"), Char), intMaxLength), .Font)

                        .TextHeight = sizSize.Height + 7
                        .TextWidth = sizSize.Width + 7

                    ' The width is the caption width plus the line height, which leaves a square
                    ' of that height for the tick box, plus 5. Example: a caption measuring 60 by
                    ' 14 gives a check box of 79 by 16. Without a caption, one W is measured.
                    Case eControlType.CheckBox

                        If .LabelText <> "" Then
                            sizSize = Graphics.MeasureString(.LabelText, .Font)
                        Else
                            sizSize = Graphics.MeasureString("W", .Font)
                        End If

                        .Height = CType(sizSize.Height, Int32) + 2
                        .Width = CType(sizSize.Width, Int32) + CType(sizSize.Height, Int32) + 5

                    Case eControlType.Button

                        ' Buttons are set to 70 by 25 whatever the earlier defaults were.
                        ' WidthText and HeightText in the next pass can still override this.
                        .Height = 25
                        .Width = 70

                End Select

            End With

        Next objControl

        ' Apply page and other bounds

        objPreviousControl = Nothing

        ' Bounds pass: TopText, LeftText and the size texts are turned into numbers, and then
        ' caption, text and table rectangles are derived. objPreviousControl links each control to
        ' the last visible or searchable one before it, so SAMEROW, NEXTROW and key-function
        ' chaining depend on the order of m_Controls. The previous control's Height is already
        ' final when it is read.
        For Each objControl In m_Controls

            With objControl

                ' intMaxWidth starts as the page height, and the DataGrid branch clips the grid's
                ' bottom to it. The LabelBox and TextBox branch reuses the same variable for the
                ' control's total width. intMaxColumnWidth is the page width that text fields,
                ' grid columns and key functions must fit in.
                intMaxWidth = m_ControlsPage.Item(.Page).Height
                intMaxColumnWidth = m_ControlsPage.Item(.Page).Width()

                ' The link to the previous control is cut on a page change, but only when both
                ' controls are visible. SAMEROW and NEXTROW then start again at top 3.
                If Not objPreviousControl Is Nothing Then
                    If .Visible And objPreviousControl.Visible Then
                        If .Page <> objPreviousControl.Page Then
                            objPreviousControl = Nothing
                        End If
                    End If
                End If

                Select Case .ControlType

                    ' Every type except Variable goes through this pass. Line gets bounds here but
                    ' no Windows Forms control later.
                    Case eControlType.Label, eControlType.LabelBox, eControlType.TextBox, eControlType.CheckBox, eControlType.DataGrid, eControlType.Button, eControlType.KeyFunction, eControlType.Line

                        ' Set Top

                        If .TopText <> "" Then

                            ' TopText may be a number, SAMEROW, NEXTROW or an expression for
                            ' GetControlBoundsFromString. When it is empty, the Top from the
                            ' defaults pass stays.
                            If IsNumericExt(.TopText) Then
                                .Top = Int32.Parse(.TopText)
                            Else
                                Select Case .TopText.ToUpper

                                    Case "SAMEROW"

                                        ' SAMEROW copies the previous control's Top, or uses 3
                                        ' when there is none.
                                        If objPreviousControl Is Nothing Then
                                            .Top = 3
                                        Else
                                            .Top = objPreviousControl.Top
                                        End If

                                        Select Case .ControlType

                                            Case eControlType.TextBox

                                                ' When the previous control has its caption on top,
                                                ' its text box starts lower than its Top. A text box
                                                ' on the same row with no caption or a left caption
                                                ' therefore takes the previous TextTop, so the two
                                                ' boxes line up and this one does not sit level with
                                                ' the caption above.
                                                If Not objPreviousControl Is Nothing Then
                                                    If objPreviousControl.LabelPosition = ePosition.Top Then
                                                        If (.LabelWidth = 0) Or (.LabelPosition = ePosition.Left) Then
                                                            .Top = objPreviousControl.TextTop
                                                        End If
                                                    End If
                                                End If

                                            Case Else

                                        End Select

                                    Case "NEXTROW"

                                        ' NEXTROW puts the control under the previous one. The gap
                                        ' is 5 pixels before a Button, 4 before a Line and 1
                                        ' otherwise, with 3 more after a Button and 4 more after a
                                        ' Line. Example: after a button at top 10 with height 25,
                                        ' a text box starts at 10 + 25 + 1 + 3 = 39.
                                        If objPreviousControl Is Nothing Then
                                            .Top = 3
                                        Else

                                            Select Case .ControlType
                                                Case eControlType.Button
                                                    .Top = objPreviousControl.Top + objPreviousControl.Height + 5
                                                Case eControlType.Line
                                                    .Top = objPreviousControl.Top + objPreviousControl.Height + 4
                                                Case Else
                                                    .Top = objPreviousControl.Top + objPreviousControl.Height + 1
                                            End Select

                                            Select Case objPreviousControl.ControlType
                                                Case eControlType.Button
                                                    .Top += 3
                                                Case eControlType.Line
                                                    .Top += 4
                                                Case Else
                                            End Select

                                        End If

                                    Case Else
                                        ' Any other word is an expression resolved against this
                                        ' control's page.
                                        .Top = GetControlBoundsFromString(.TopText, .Page)

                                End Select

                            End If

                        End If

                        ' Set Left

                        If .LeftText = "" Then

                        Else

                            ' A negative number selects a page column, so "-2" places the control
                            ' at the page's ColumnLeft(2). Zero or a positive number is an
                            ' absolute left.
                            If IsNumericExt(.LeftText) Then

                                intLeft = Int32.Parse(.LeftText)

                                If intLeft < 0 Then
                                    .Left = m_ControlsPage.Item(.Page).ColumnLeft(-(Int32.Parse(.LeftText)))
                                Else
                                    .Left = Int32.Parse(.LeftText)
                                End If

                            Else

                                ' A CENTER text is read as three comma fields: the word, this
                                ' control's position and the number of equal-width slots on the
                                ' row. It uses the Width in effect here, before WidthText is
                                ' applied below. Example: page width 240, width 70 and three slots
                                ' give gaps of (240 - 210) \ 4 = 7, and position 2 lands at 7 + 77
                                ' = 84.
                                If .LeftText.IndexOf("CENTER", StringComparison.CurrentCultureIgnoreCase) <> -1 Then

                                    Dim intLeftSpace As Integer
                                    Dim intLeftPos As Integer
                                    Dim intNumberColumns As Integer

                                    intLeftPos = Int32.Parse(.LeftText.Split(",")(1))
                                    intNumberColumns = Int32.Parse(.LeftText.Split(",")(2))

                                    intLeftSpace = (m_ControlsPage.Item(.Page).Width - (.Width * intNumberColumns)) \ (intNumberColumns + 1)

                                    .Left = intLeftSpace + ((.Width + intLeftSpace) * (intLeftPos - 1))

                                Else

                                    .Left = GetControlBoundsFromString(.LeftText, .Page)

                                End If

                            End If

                        End If

                        ' Set Height

                        If .HeightText = "" Then
                        Else

                            ' A height text containing an X is read by GetControlHeightFromString
                            ' with this control's font. The same X also makes a TextBox multiline
                            ' when it is created.
                            If .HeightText.ToUpper.IndexOf("X") <> -1 Then
                                .Height = GetControlHeightFromString(.HeightText, .Font)
                            Else
                                If IsNumericExt(.HeightText) Then
                                    .Height = Int32.Parse(.HeightText)
                                Else
                                    .Height = GetControlBoundsFromString(.HeightText, .Page)
                                End If
                            End If

                        End If

                        ' Set Width

                        If .WidthText = "" Then
                        Else
                            If IsNumericExt(.WidthText) Then
                                .Width = Int32.Parse(.WidthText)
                            Else
                                .Width = GetControlBoundsFromString(.WidthText, .Page)
                            End If
                        End If

                        ' Set LabelWidth

                        If .LabelWidthText = "" Then
                        Else

                            ' A negative number takes that page column's label width, so SPRING
                            ' columns resolved above flow in here. SPRING on the control itself
                            ' stores -999, which the LabelBox and TextBox branch replaces with the
                            ' measured caption width plus 2. Any other word names another
                            ' descriptor whose current LabelWidth is copied, so that descriptor
                            ' must come earlier in m_Controls for the copy to carry its resolved
                            ' value.
                            If IsNumericExt(.LabelWidthText) Then

                                intLeft = Int32.Parse(.LabelWidthText)

                                If intLeft < 0 Then
                                    .LabelWidth = m_ControlsPage.Item(.Page).ColumnLabelWidth(-(Int32.Parse(.LabelWidthText)))
                                Else
                                    .LabelWidth = Int32.Parse(.LabelWidthText)
                                End If

                            Else

                                Select Case .LabelWidthText.ToUpper

                                    Case "SPRING"
                                        .LabelWidth = -999

                                    Case Else
                                        .LabelWidth = m_Controls.Item(.LabelWidthText).LabelWidth
                                End Select

                            End If

                        End If

                        ' Set TextWidth

                        If .TextWidthText = "" Then
                        Else
                            ' An explicit text width replaces the width measured in the sizing
                            ' pass.
                            If IsNumericExt(.TextWidthText) Then
                                .TextWidth = Int32.Parse(.TextWidthText)
                            Else
                                .TextWidth = GetControlBoundsFromString(.TextWidthText, .Page)
                            End If
                        End If


                        ' Set TableHeight

                        If .TableHeightText = "" Then
                        Else
                            If .TableHeightText.ToUpper.IndexOf("X") <> -1 Then
                                .TableHeight = GetControlHeightFromString(.TableHeightText, .TableFont)
                            Else

                                If IsNumericExt(.TableHeightText) Then
                                    .TableHeight = Int32.Parse(.TableHeightText)
                                Else
                                    .TableHeight = GetControlBoundsFromString(.TableHeightText, .Page)
                                End If
                            End If
                        End If

                        ' Set TableWidth

                        If .TableWidthText = "" Then
                        Else
                            ' A negative TableWidthText other than -99 becomes minus the page
                            ' column width. The value stays negative and is finished below once
                            ' the text position is known. Example: "-1" with ColumnWidth(1) = 200
                            ' stores -200. A value of -99 is stored as it is.
                            If IsNumericExt(.TableWidthText) Then

                                intLeft = Int32.Parse(.TableWidthText)

                                If intLeft = -99 Then
                                    .TableWidth = Int32.Parse(.TableWidthText)
                                Else

                                    If intLeft < 0 Then
                                        .TableWidth = -m_ControlsPage.Item(.Page).ColumnWidth(-(Int32.Parse(.TableWidthText)))
                                    Else
                                        .TableWidth = Int32.Parse(.TableWidthText)
                                    End If

                                End If

                            Else
                                .TableWidth = GetControlBoundsFromString(.TableWidthText, .Page)
                            End If
                        End If


                        ' Set Grid Height and Width

                        For intCounter = 1 To .GridColumnsCount

                            With .GridColumnItem(intCounter)

                                If .HeightText = "" Then
                                Else
                                    If .HeightText.ToUpper.IndexOf("X") <> -1 Then
                                        .Height = GetControlHeightFromString(.HeightText, objControl.Font)
                                    Else
                                        .Height = Int32.Parse(.HeightText)
                                    End If
                                End If

                                If .WidthText = "" Then
                                Else
                                    If IsNumericExt(.WidthText) Then
                                        .Width = Int32.Parse(.WidthText)
                                    Else
                                        .Width = GetControlBoundsFromString(.WidthText, objControl.Page)
                                    End If
                                End If

                            End With

                        Next intCounter

                        ' Table Bottom/Right

                        Select Case .ControlType
                            Case eControlType.LabelBox, eControlType.TextBox

                                ' The text box starts at the control's origin and is moved by the
                                ' caption below. An explicit Height replaces the measured text
                                ' height and also stays as the overall Height, because the fill-in
                                ' at the end of this branch applies only when Height is 0.
                                .TextTop = .Top
                                .TextLeft = .Left

                                If .Height <> 0 Then
                                    .TextHeight = .Height
                                End If

                                ' A text box with a search grid command is widened by a square
                                ' search button of side TextHeight that overlaps the box by one
                                ' pixel, so the extra width is TextHeight - 1. Example: TextWidth
                                ' 100 and TextHeight 20 give TextWidthExt 119.
                                If .ControlType = eControlType.TextBox And .SearchGridCommand <> "" Then
                                    .TextWidthExt = .TextWidth + .TextHeight - 1
                                Else
                                    .TextWidthExt = .TextWidth
                                End If

                                ' intTop and intMaxWidth add up the overall height and width of
                                ' text, caption and table. They are used only when Height or Width
                                ' was not given.
                                intTop = .TextHeight
                                intMaxWidth = .TextWidthExt

                                ' Set Label Position

                                If .LabelWidth = 0 Then
                                Else

                                    ' -999 is the SPRING marker set above, and it becomes the
                                    ' caption's own measured width plus 2.
                                    If .LabelWidth = -999 Then
                                        .LabelWidth = CType(Graphics.MeasureString(.LabelText, .LabelFont).Width, Int32) + 2
                                    End If

                                    Select Case .LabelPosition

                                        ' Left caption: it starts at Left, one pixel lower and two
                                        ' pixels shorter than the box. The box moves right by the
                                        ' caption width, which also adds to the overall width.
                                        Case ePosition.Left
                                            .LabelTop = .TextTop + 1
                                            .LabelLeft = .Left
                                            .LabelHeight = .TextHeight - 2
                                            .TextLeft = .Left + .LabelWidth
                                            intMaxWidth += .LabelWidth

                                        ' Top caption: it takes its own LabelHeight, or one
                                        ' measured line when that is 0. The box moves down by that
                                        ' height plus 1, which adds to the overall height.
                                        Case ePosition.Top
                                            sizSize = Graphics.MeasureString("W", .LabelFont)
                                            .LabelTop = .Top
                                            .LabelLeft = .Left
                                            .LabelHeight = IIf(.LabelHeight <> 0, .LabelHeight, CType(sizSize.Height, Int32))
                                            .TextTop = .Top + .LabelHeight + 1
                                            intTop += .LabelHeight + 1

                                    End Select

                                End If

                                ' The text and search button are shrunk to end at the page width.
                                ' Example: page width 240, TextLeft 100 and TextWidthExt 160
                                ' overflow by 20, so TextWidth, TextWidthExt and the overall width
                                ' each lose 20.
                                If .TextLeft + .TextWidthExt > intMaxColumnWidth Then
                                    intLeft = (.TextLeft + .TextWidthExt) - intMaxColumnWidth
                                    .TextWidth -= intLeft
                                    .TextWidthExt -= intLeft
                                    intMaxWidth -= intLeft
                                End If

                                ' Set Table Position

                                If .TableWidth = 0 Then
                                Else

                                    ' A negative TableWidth, set above from a page column, marks a
                                    ' right edge rather than a width. A table on the right is
                                    ' narrowed by the box width, by the caption's right edge when
                                    ' the caption is on the left, and by 2 more. Any other table
                                    ' runs from TextLeft to that edge minus 1. Example: -200 with
                                    ' TextLeft 60 gives 139 for a table below.
                                    If .TableWidth < 0 Then
                                        Select Case .TablePosition
                                            Case ePosition.Right
                                                .TableWidth = -.TableWidth - .TextWidthExt - CInt(IIf(.LabelPosition = ePosition.Left, .LabelLeft + .LabelWidth, 0)) - 2
                                            Case Else
                                                .TableWidth = -.TableWidth - .TextLeft - 1
                                        End Select
                                    End If

                                    Select Case .TablePosition

                                        ' Right table: it sits beside the box with a one-pixel
                                        ' gap, at the same top and one pixel shorter. Its width
                                        ' adds to the overall width.
                                        Case ePosition.Right
                                            .TableTop = .TextTop
                                            .TableLeft = .TextLeft + .TextWidthExt + 1
                                            .TableHeight = .TextHeight - 1
                                            intMaxWidth += .TableWidth

                                        ' Bottom table: it sits under the box with a one-pixel
                                        ' gap, aligned with the text. Its height is TableHeight or
                                        ' one measured line plus 2, and it adds its height plus 2
                                        ' to the overall height.
                                        Case ePosition.Bottom
                                            sizSize = Graphics.MeasureString("W", .TableFont)
                                            .TableTop = .TextTop + .TextHeight + 1
                                            .TableLeft = .TextLeft
                                            .TableHeight = IIf(.TableHeight <> 0, .TableHeight, CType(sizSize.Height, Int32) + 2)
                                            intTop += .TableHeight + 2

                                    End Select

                                End If

                                ' Computed sizes are filled in only when no explicit Height or
                                ' Width was resolved above.
                                If .Height = 0 Then
                                    .Height = intTop
                                End If

                                If .Width = 0 Then
                                    .Width = intMaxWidth
                                End If

                            Case eControlType.DataGrid

                                ' Visible columns are measured as TextMaxLength W characters, or
                                ' one when that is unset. An unset width takes the measure only
                                ' when TextMaxLength is given. Columns placed below the grid get
                                ' one line plus 2 of height and, unless they share a row, add
                                ' their height plus 1 to TableHeight on top of any TableHeightText
                                ' value.
                                For intCounter = 1 To .GridColumnsCount

                                    If .GridColumnItem(intCounter).Visible Then
                                        sizSize = Graphics.MeasureString(New String("W", CType(IIf(.GridColumnItem(intCounter).TextMaxLength <> 0, .GridColumnItem(intCounter).TextMaxLength, 1), Int32)), .Font)

                                        If .GridColumnItem(intCounter).Width = 0 And .GridColumnItem(intCounter).TextMaxLength <> 0 Then
                                            .GridColumnItem(intCounter).Width = sizSize.Width
                                        End If

                                        Select Case .GridColumnItem(intCounter).Position

                                            Case ePosition.Bottom
                                                If .GridColumnItem(intCounter).Height = 0 Then
                                                    .GridColumnItem(intCounter).Height = CType(sizSize.Height, Int32) + 2
                                                End If

                                                If StrComp(.GridColumnItem(intCounter).TopText, "SAMEROW", CompareMethod.Text) <> 0 Then
                                                    .TableHeight += .GridColumnItem(intCounter).Height + 1
                                                End If

                                            Case Else

                                        End Select

                                    End If

                                Next intCounter

                                ' The grid is clipped so its bottom does not go past the page
                                ' height held in intMaxWidth.
                                If .Top + .Height > intMaxWidth Then
                                    .Height = intMaxWidth - .Top
                                End If

                                ' The row area is what remains after the lower columns. It is
                                ' rounded down to whole rows of line height plus 5, then 3 pixels
                                ' are added. Example: Height 200, TableHeight 40 and a 13-pixel
                                ' line give rows of 18. 160 / 18 floors to 8, so TextHeight is 147
                                ' and Height becomes 187.
                                .TextHeight = .Height - .TableHeight

                                sizSize = Graphics.MeasureString("W", .Font)

                                intNumberRows = Math.Floor(.TextHeight / (sizSize.Height + 5))

                                .TextHeight = Math.Floor(.TextHeight / (sizSize.Height + 5)) * (sizSize.Height + 5) + 3

                                .Height = .TextHeight + .TableHeight

                                ' Lower columns are stacked from one pixel under the row area, and
                                ' each column without a TopText takes the next slot. SAMEROW
                                ' copies the Top of the column just before it in the list. Other
                                ' texts go to GetControlGridColumnBoundsFromString.
                                intTop = .Top + .TextHeight + 1

                                For intCounter = 1 To .GridColumnsCount

                                    If .GridColumnItem(intCounter).Visible Then

                                        Select Case .GridColumnItem(intCounter).Position

                                            Case ePosition.Bottom

                                                ' A negative caption width on a lower column selects
                                                ' that page column's label width, as it does for
                                                ' text boxes.
                                                If .GridColumnItem(intCounter).LabelWidth < 0 Then
                                                    .GridColumnItem(intCounter).LabelWidth = m_ControlsPage.Item(.Page).ColumnLabelWidth(-.GridColumnItem(intCounter).LabelWidth)
                                                End If

                                                If .GridColumnItem(intCounter).TopText <> "" Then
                                                    Select Case .GridColumnItem(intCounter).TopText.ToUpper
                                                        Case "SAMEROW"
                                                            .GridColumnItem(intCounter).Top = .GridColumnItem(intCounter - 1).Top
                                                        Case Else
                                                            .GridColumnItem(intCounter).Top = GetControlGridColumnBoundsFromString(objControl, .GridColumnItem(intCounter).TopText)
                                                    End Select
                                                Else
                                                    .GridColumnItem(intCounter).Top = intTop
                                                    intTop += .GridColumnItem(intCounter).Height + 1
                                                End If

                                                ' Lower columns start at the grid's Left unless
                                                ' LeftText says otherwise. The value box follows the
                                                ' caption and is clipped to the page width.
                                                If .GridColumnItem(intCounter).LeftText <> "" Then
                                                    .GridColumnItem(intCounter).Left = GetControlGridColumnBoundsFromString(objControl, .GridColumnItem(intCounter).LeftText)
                                                Else
                                                    .GridColumnItem(intCounter).Left = .Left
                                                End If

                                                .GridColumnItem(intCounter).TextLeft = .GridColumnItem(intCounter).Left + .GridColumnItem(intCounter).LabelWidth

                                                If .GridColumnItem(intCounter).TextLeft + .GridColumnItem(intCounter).Width > intMaxColumnWidth Then
                                                    .GridColumnItem(intCounter).Width -= (.GridColumnItem(intCounter).TextLeft + .GridColumnItem(intCounter).Width) - intMaxColumnWidth
                                                End If

                                            Case ePosition.Top

                                            Case Else

                                        End Select

                                    End If

                                Next intCounter

                            Case eControlType.KeyFunction

                                ' Key functions without a width share the page width equally, with
                                ' one-pixel gaps. Example: page width 240 with 4 registered keys
                                ' gives (240 - 3) \ 4 = 59 each. A key function with Left 0 that
                                ' follows another key function is placed right after it, so the
                                ' four land at 0, 60, 120 and 180.
                                If .Width = 0 Then
                                    .Width = (intMaxColumnWidth - ((m_ControlsPage.Item(.Page).KeyFunctionCount - 1) * 1)) \ m_ControlsPage.Item(.Page).KeyFunctionCount
                                End If

                                If .Left = 0 And Not objPreviousControl Is Nothing Then
                                    If objPreviousControl.ControlType = eControlType.KeyFunction Then
                                        .Left = objPreviousControl.Left + objPreviousControl.Width + 1
                                    End If
                                End If

                        End Select

                        ' Save previous bounds

                        If .Visible Or .SearchKey <> "" Then
                            ' Only visible controls or those with a search key become the
                            ' reference for the next control's SAMEROW and NEXTROW. Invisible
                            ' controls without a search key do not move that reference.
                            objPreviousControl = objControl
                        End If

                End Select

            End With


        Next objControl

        ' Measuring ends here, and the creation pass below only copies the resolved numbers.
        Graphics.Dispose()

        ' Creation pass: it walks m_Controls in order, builds one or more Windows Forms controls
        ' per descriptor and adds them to its page's container.
        ctlControlsGroup = Me.Controls
        strPage = ""

        For Each objControl In m_Controls

            With objControl

                Select Case .ControlType

                    Case eControlType.Label, eControlType.LabelBox, eControlType.TextBox, eControlType.CheckBox, eControlType.DataGrid, eControlType.Button, eControlType.KeyFunction

                        ' The container changes only when Page differs, compared without regard to
                        ' case, from the last one seen. An empty Page means Me.Controls. A named
                        ' page is reached through the TabControl's position and the page's
                        ' PageIndex. Descriptors whose pages alternate simply switch containers
                        ' back and forth.
                        If StrComp(.Page, strPage, CompareMethod.Text) <> 0 Then
                            strPage = objControl.Page
                            grpPage = m_ControlsPage.Item(objControl.Page)
                            If .Page = "" Then
                                ctlControlsGroup = Me.Controls
                            Else
                                ctlControlsGroup = Me.Controls.Item(grpPage.TabControlIndex).Controls.Item(grpPage.PageIndex).Controls
                            End If
                        End If

                        ' The descriptor keeps the collection it was added to. The index fields
                        ' set below are positions in this collection and hold only as long as
                        ' nothing is inserted or removed before them.
                        .Container = ctlControlsGroup

                End Select

                Select Case .ControlType

                    Case eControlType.Label

                        ' Label field

                        Dim lblLabel As New System.Windows.Forms.Label

                        With lblLabel
                            .Name = objControl.Name
                            .Bounds = New System.Drawing.Rectangle(objControl.Left, objControl.Top, objControl.Width, objControl.Height)
                            .Font = objControl.Font
                            .BackColor = objControl.BackColor
                            .ForeColor = objControl.ForeColor
                            .Enabled = True
                            .Visible = objControl.Visible
                        End With

                        ' Center and Right map to top-aligned content. Every other value,
                        ' including an unset one, aligns top left.
                        Select Case .TextAlign
                            Case ePosition.Center
                                lblLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
                            Case ePosition.Right
                                lblLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
                            Case Else
                                lblLabel.TextAlign = System.Drawing.ContentAlignment.TopLeft
                        End Select

                        ctlControlsGroup.Add(lblLabel)

                        ' ControlIndex is read right after Add, so it is the label's position in
                        ' its page container.
                        .ControlIndex = ctlControlsGroup.Count - 1

                    ' A LabelBox is built only from Label controls: an optional caption named lbl_
                    ' plus the name, an optional table background named tbl_ plus the name, and
                    ' the value label under the descriptor's own name. None of them is given a
                    ' TabIndex.
                    Case eControlType.LabelBox

                        ' Field Text

                        If .LabelWidth <> 0 Then

                            Dim cLabelBox As New System.Windows.Forms.Label

                            With cLabelBox
                                .Name = "lbl_" & objControl.Name
                                .Bounds = New System.Drawing.Rectangle(objControl.LabelLeft, objControl.LabelTop, objControl.LabelWidth, objControl.LabelHeight)
                                .Text = objControl.LabelText
                                .Font = objControl.LabelFont
                                .BackColor = objControl.LabelBackColor
                                .ForeColor = objControl.LabelForeColor
                                .Enabled = True
                                .Visible = objControl.Visible
                            End With

                            ctlControlsGroup.Add(cLabelBox)

                            .LabelIndex = ctlControlsGroup.Count - 1

                        End If

                        ' Bounds & Background

                        If .TableWidth <> 0 Then

                            Dim cLabelBack As New System.Windows.Forms.Label

                            With cLabelBack
                                .Name = "tbl_" & objControl.Name
                                ' The table background and the value label are inset by one pixel
                                ' on every side, hence the +1 offset and the -2 size.
                                .Bounds = New System.Drawing.Rectangle(objControl.TableLeft + 1, objControl.TableTop + 1, objControl.TableWidth - 2, objControl.TableHeight - 2)
                                .Font = objControl.TableFont
                                .BackColor = objControl.TableBackColor
                                .ForeColor = objControl.TableForeColor
                                .Enabled = True
                                .Enabled = True
                                .Visible = objControl.Visible
                            End With

                            ctlControlsGroup.Add(cLabelBack)

                            .TableIndex = ctlControlsGroup.Count - 1

                        End If

                        ' Draw Field

                        Dim cText As New System.Windows.Forms.Label

                        With cText
                            .Name = objControl.Name
                            .Bounds = New System.Drawing.Rectangle(objControl.TextLeft + 1, objControl.TextTop + 1, objControl.TextWidth - 2, objControl.TextHeight - 2)
                            .Font = objControl.Font
                            .BackColor = objControl.BackColor
                            .ForeColor = objControl.ForeColor
                            .Enabled = True
                            .Visible = objControl.Visible
                        End With

                        ' intIndex is advanced even though the value label gets no TabIndex.
                        intIndex += 1

                        ctlControlsGroup.Add(cText)

                        .ControlIndex = ctlControlsGroup.Count - 1

                    Case eControlType.TextBox

                        ' Field & Table Label

                        If .LabelWidth <> 0 Then

                            Dim cLabelBox As New System.Windows.Forms.Label

                            With cLabelBox
                                .Name = "lbl_" & objControl.Name
                                .Bounds = New System.Drawing.Rectangle(objControl.LabelLeft, objControl.LabelTop, objControl.LabelWidth, objControl.LabelHeight)
                                .Text = objControl.LabelText
                                .Font = objControl.LabelFont
                                .BackColor = objControl.LabelBackColor
                                .ForeColor = objControl.LabelForeColor
                                .Enabled = True
                                .Visible = objControl.Visible
                            End With

                            ctlControlsGroup.Add(cLabelBox)

                            .LabelIndex = ctlControlsGroup.Count - 1

                        End If

                        If .TableWidth <> 0 Then

                            Dim cLabelBox As New System.Windows.Forms.Label

                            With cLabelBox
                                .Name = "tbl_" & objControl.Name
                                ' The table label of a text box is inset one pixel at top and left
                                ' only. A disabled field shows the user control's background
                                ' instead of the table colour.
                                .Bounds = New System.Drawing.Rectangle(objControl.TableLeft + 1, objControl.TableTop + 1, objControl.TableWidth - 1, objControl.TableHeight - 1)
                                .Font = objControl.TableFont
                                .BackColor = IIf(objControl.Enabled, objControl.TableBackColor, m_BackColor)
                                .ForeColor = objControl.TableForeColor
                                .Enabled = objControl.Enabled
                                .Visible = objControl.Visible
                            End With

                            ctlControlsGroup.Add(cLabelBox)

                            .TableIndex = ctlControlsGroup.Count - 1

                        End If

                        ' Draw Field
                        Dim cText As New System.Windows.Forms.TextBox

                        With cText
                            .Name = objControl.Name
                            .Bounds = New System.Drawing.Rectangle(objControl.TextLeft, objControl.TextTop, objControl.TextWidth, objControl.TextHeight)
                            ' MaxLength uses TextMaxLength even when TextMaxLengthBox set the
                            ' drawn width, so the box can be sized for a different number of
                            ' characters than it accepts.
                            .MaxLength = objControl.TextMaxLength
                            .Font = objControl.Font
                            .BackColor = objControl.BackColor
                            .ForeColor = objControl.ForeColor
                            .Enabled = objControl.Enabled
                            .Visible = objControl.Visible
                            .ReadOnly = objControl.TextReadOnly
                            .TabIndex = intIndex
                        End With

                        ' The same X test that sent HeightText to GetControlHeightFromString makes
                        ' the box multiline.
                        If .HeightText.ToUpper.IndexOf("X") <> -1 Then
                            cText.Multiline = True
                        End If

                        intIndex += 1

                        AddHandler cText.GotFocus, AddressOf cTextBox_GotFocus
                        AddHandler cText.LostFocus, AddressOf cTextBox_LostFocus
                        AddHandler cText.KeyDown, AddressOf cTextBox_KeyDown
                        AddHandler cText.KeyPress, AddressOf cTextBox_KeyPress
                        AddHandler cText.Validating, AddressOf cTextBox_Validating

                        ctlControlsGroup.Add(cText)

                        .ControlIndex = ctlControlsGroup.Count - 1

                        ' Draw Search

                        If .SearchGridCommand <> "" Then

                            Dim cPictureBox As New System.Windows.Forms.PictureBox

                            With cPictureBox
                                .Name = "pcb_" & objControl.Name
                                ' The search button is a square of side TextHeight that starts at
                                ' the text box's last pixel column. It therefore ends exactly at
                                ' TextLeft + TextWidthExt, the width reserved for it in the bounds
                                ' pass.
                                .Bounds = New System.Drawing.Rectangle(objControl.TextLeft + objControl.TextWidth - 1, objControl.TextTop, objControl.TextHeight, objControl.TextHeight)
                                .BackColor = Color.Gold
                                .Enabled = objControl.Enabled
                                .Visible = objControl.Visible
                            End With

                            AddHandler cPictureBox.Paint, AddressOf cTextBoxSearch_Paint
                            AddHandler cPictureBox.Click, AddressOf cTextBoxSearch_Click

                            ctlControlsGroup.Add(cPictureBox)

                            ' SearchPictureIndex is the button's position in the same container as
                            ' the text box, which was added just before it.
                            .SearchPictureIndex = ctlControlsGroup.Count - 1

                        End If

                    Case eControlType.CheckBox

                        ' Field

                        Dim cCheckBox As New System.Windows.Forms.CheckBox

                        With cCheckBox
                            .Name = objControl.Name
                            .Bounds = New System.Drawing.Rectangle(objControl.Left, objControl.Top, objControl.Width, objControl.Height)
                            .Text = objControl.LabelText
                            .Font = objControl.Font
                            .BackColor = objControl.BackColor
                            .ForeColor = objControl.ForeColor
                            .Enabled = objControl.Enabled
                            .Visible = objControl.Visible
                            ' Check boxes take the next tab index, as text boxes do.
                            .TabIndex = intIndex
                        End With

                        intIndex += 1

                        AddHandler cCheckBox.Click, AddressOf cCheckBox_Click
                        AddHandler cCheckBox.KeyDown, AddressOf cCheckBox_KeyDown
                        AddHandler cCheckBox.GotFocus, AddressOf cCheckBox_GotFocus
                        AddHandler cCheckBox.LostFocus, AddressOf cCheckBox_LostFocus

                        ctlControlsGroup.Add(cCheckBox)

                        .ControlIndex = ctlControlsGroup.Count - 1

                    Case eControlType.DataGrid

                        Dim grdGrid As New System.Windows.Forms.DataGrid
                        Dim grdTableStyle As New System.Windows.Forms.DataGridTableStyle
                        Dim GridTextColumn As GoDataGridColumnStyle

                        ' The binding source stays in initialisation while the grid, table style
                        ' and columns are set up, and EndInit runs only after the grid is in its
                        ' container. GridBindingSource must implement ISupportInitialize or the
                        ' cast throws.
                        CType(.GridBindingSource, ISupportInitialize).BeginInit()

                        grdTableStyle.MappingName = .GridTableName
                        ' On the desktop the table style's own row headers and header colours win
                        ' over the grid's, so it takes the grid's.
                        grdTableStyle.RowHeadersVisible = False
                        grdTableStyle.HeaderBackColor = .HeaderBackColor
                        grdTableStyle.HeaderForeColor = .HeaderForeColor

                        ' An empty GridTableName only shows a message, and setup continues with an
                        ' empty mapping name.
                        If .GridTableName = "" Then
                            MsgBox("Property GridTableName not found", MsgBoxStyle.Critical, "GoMakCE")
                        End If

                        With grdGrid
                            .Name = objControl.Name
                            .DataSource = objControl.GridBindingSource
                            ' The grid's height is TextHeight, the whole-row area. Columns placed
                            ' below it are separate labels in the remaining TableHeight.
                            .Bounds = New System.Drawing.Rectangle(objControl.Left, objControl.Top, objControl.Width, objControl.TextHeight)
                            .Font = objControl.Font
                            .BackColor = objControl.BackColor
                            .ForeColor = objControl.ForeColor
                            .BackgroundColor = objControl.BackColor
                            .HeaderBackColor = objControl.HeaderBackColor
                            .HeaderForeColor = objControl.HeaderForeColor
                            .SelectionBackColor = objControl.SelectBackColor
                            .SelectionForeColor = objControl.SelectForeColor
                            .ColumnHeadersVisible = True
                            ' The handheld grid has no caption bar; the desktop one hides it.
                            .CaptionVisible = False
                            .RowHeadersVisible = False
                            .Enabled = objControl.Enabled
                            .TableStyles.Add(grdTableStyle)
                        End With

                        AddHandler grdGrid.CurrentCellChanged, AddressOf cDataGrid_CurrentCellChanged
                        AddHandler grdGrid.DoubleClick, AddressOf cDataGrid_DoubleClick
                        AddHandler grdGrid.KeyDown, AddressOf cDataGrid_KeyDown
                        AddHandler grdGrid.KeyPress, AddressOf cDataGrid_KeyPress
                        AddHandler grdGrid.PreviewKeyDown, AddressOf cDataGrid_PreviewKeyDown
                        AddHandler grdGrid.GotFocus, AddressOf cDataGrid_GotFocus

                        ' Visible columns with Position Top become grid columns, in list order.
                        ' Every other visible column becomes a caption label and a value label
                        ' below the grid, coloured with the selection colours.
                        For intCounter = 1 To .GridColumnsCount

                            If .GridColumnItem(intCounter).Visible Then

                                Select Case .GridColumnItem(intCounter).Position

                                    Case ePosition.Top
                                        GridTextColumn = New GoDataGridColumnStyle

                                        With GridTextColumn
                                            ' Each column style gets its owner grid and its number
                                            ' and date settings, and WidthExt starts equal to
                                            ' Width. Format and paint events of the column go to
                                            ' the handlers attached next.
                                            .Owner = grdGrid
                                            .Name = objControl.GridColumnItem(intCounter).Name
                                            .VarType = objControl.GridColumnItem(intCounter).VarType
                                            .NumberDecimals = objControl.GridColumnItem(intCounter).TextNumberDecimals
                                            .NumberGroup = objControl.GridColumnItem(intCounter).TextNumberGroup
                                            .Align = objControl.GridColumnItem(intCounter).TextAlign
                                            .DateSeparator = m_DateSeparator
                                            .Width = objControl.GridColumnItem(intCounter).Width
                                            .WidthExt = .Width
                                            .HeaderText = objControl.GridColumnItem(intCounter).LabelText
                                            .MappingName = objControl.GridColumnItem(intCounter).DbField
                                        End With

                                        AddHandler GridTextColumn.GetNumberDecimals, AddressOf cDataGridColumnStyle_GetNumberDecimals
                                        AddHandler GridTextColumn.CellFormat, AddressOf cDataGridColumnStyle_CellFormat
                                        AddHandler GridTextColumn.CellPaint, AddressOf cDataGridColumnStyle_CellPaint

                                        grdTableStyle.GridColumnStyles.Add(GridTextColumn)

                                    Case Else

                                        ' A caption is created only for a nonzero LabelWidth,
                                        ' which may already be the page column width resolved in
                                        ' the bounds pass.
                                        If .GridColumnItem(intCounter).LabelWidth <> 0 Then

                                            Dim objLabelBox As New System.Windows.Forms.Label

                                            With objLabelBox
                                                .Name = "lbl_" & objControl.Name & "_" & objControl.GridColumnItem(intCounter).Name
                                                .Bounds = New System.Drawing.Rectangle(objControl.GridColumnItem(intCounter).Left, objControl.GridColumnItem(intCounter).Top, objControl.GridColumnItem(intCounter).LabelWidth, objControl.GridColumnItem(intCounter).Height)
                                                .TextAlign = System.Drawing.ContentAlignment.TopLeft
                                                .Font = objControl.LabelFont
                                                .ForeColor = objControl.LabelForeColor
                                                .BackColor = objControl.LabelBackColor
                                                .Text = objControl.GridColumnItem(intCounter).LabelText
                                                .Visible = objControl.GridColumnItem(intCounter).Visible
                                            End With

                                            ctlControlsGroup.Add(objLabelBox)
                                            .GridColumnItem(intCounter).LabelIndex = ctlControlsGroup.Count - 1

                                        End If

                                        Dim cText As New System.Windows.Forms.Label

                                        With cText
                                            .Name = "box_" & objControl.Name & "_" & objControl.GridColumnItem(intCounter).Name
                                            .Bounds = New System.Drawing.Rectangle(objControl.GridColumnItem(intCounter).TextLeft + 1, objControl.GridColumnItem(intCounter).Top + 1, objControl.GridColumnItem(intCounter).Width - 1, objControl.GridColumnItem(intCounter).Height - 2)
                                            .TextAlign = System.Drawing.ContentAlignment.TopLeft
                                            .Font = objControl.Font
                                            .ForeColor = objControl.SelectForeColor
                                            .BackColor = objControl.SelectBackColor
                                            .Visible = objControl.GridColumnItem(intCounter).Visible
                                        End With

                                        ctlControlsGroup.Add(cText)
                                        .GridColumnItem(intCounter).LabelIndex = ctlControlsGroup.Count - 1

                                End Select

                            End If

                        Next intCounter

                        ' The grid is added after its lower-column labels, so its ControlIndex
                        ' comes after their positions.
                        ctlControlsGroup.Add(grdGrid)
                        .ControlIndex = ctlControlsGroup.Count - 1

                        CType(.GridBindingSource, ISupportInitialize).EndInit()

                    Case eControlType.Button

                        ' Buttons get no TabIndex here and do not advance intIndex.
                        Dim cButton As New System.Windows.Forms.Button

                        With cButton
                            .Name = objControl.Name
                            .Font = objControl.Font
                            .Bounds = New System.Drawing.Rectangle(objControl.Left, objControl.Top, objControl.Width, objControl.Height)
                            .BackColor = objControl.BackColor
                            .ForeColor = objControl.ForeColor
                            .Text = objControl.Text
                            .Enabled = objControl.Enabled
                            .Visible = objControl.Visible
                        End With

                        AddHandler cButton.Click, AddressOf cButton_Click
                        AddHandler cButton.KeyDown, AddressOf cButton_KeyDown
                        AddHandler cButton.GotFocus, AddressOf cButton_GotFocus
                        AddHandler cButton.LostFocus, AddressOf cButton_LostFocus

                        ctlControlsGroup.Add(cButton)
                        .ControlIndex = ctlControlsGroup.Count - 1

                    Case eControlType.KeyFunction

                        ' No Text or ForeColor is set on this PictureBox. It has a Paint handler
                        ' attached instead.
                        Dim cKeyFunction As New System.Windows.Forms.PictureBox

                        With cKeyFunction
                            .Name = objControl.Name
                            .Bounds = New System.Drawing.Rectangle(objControl.Left, objControl.Top, objControl.Width, objControl.Height)
                            .BackColor = objControl.BackColor
                            .Enabled = objControl.Enabled
                            .Visible = objControl.Visible
                        End With

                        AddHandler cKeyFunction.Paint, AddressOf cKeyFunction_Paint
                        AddHandler cKeyFunction.Click, AddressOf cKeyFunction_Click

                        ctlControlsGroup.Add(cKeyFunction)
                        .ControlIndex = ctlControlsGroup.Count - 1

                        ' The page records the key function's container position under its name,
                        ' alongside the key code registered in the defaults pass.
                        m_ControlsPage.Item(.Page).KeyFunctionControlIndex(.Name) = .ControlIndex

                    ' Lines were positioned in the bounds pass, but no Windows Forms control is
                    ' created for them here.
                    Case eControlType.Line

                End Select

            End With

        Next objControl

    End Sub


End Class
