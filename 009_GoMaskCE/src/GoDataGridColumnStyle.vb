' Draws the cells of one bound DataGrid column, turning each row's value into a check box, date
' text, plain text or formatted number by the VarType code, then centring it vertically and
' aligning it horizontally. The host configures the column through write-only properties and must
' set Owner before the grid paints, since every Paint reads the owner's Name and Font. Three
' events let the host step into each paint, in this order: GetNumberDecimals for numeric cells
' that have a NumberDecimals string, CellFormat to replace the text, and CellPaint to replace
' colours, font size and style. Check box cells raise only CellPaint and return early.
Imports System.Data
Imports System.Windows.Forms

''' <summary>
''' Grid column that draws its cells by VarType: VarBoolean a checkbox, VarDate eight-digit and
''' VarDateShort six-digit date text, VarString plain text, anything else a number.
''' </summary>
Public Class GoDataGridColumnStyle
  Inherits DataGridColumnStyle

  ''' <summary>
  ''' Windows CE call that draws a framed button into a device context; the rectangle is passed by
  ''' reference in the layout of the RECT structure below.
  ''' </summary>
  Private Declare Function DrawFrameControl Lib "coredll.dll" (ByVal hDC As System.IntPtr, _
          ByRef lprc As RECT, ByVal uType As Integer, ByVal uState As Integer) As Integer

  ''' <summary>
  ''' Field order matches the Win32 RECT layout: left, top, right, bottom edges rather than a width
  ''' and height.
  ''' </summary>
  Private Structure RECT
    Dim Left As Integer
    Dim Top As Integer
    Dim Right As Integer
    Dim Bottom As Integer
  End Structure

  ''' <summary>
  ''' Button class plus the unchecked and checked check box states passed to DrawFrameControl.
  ''' </summary>
  Private Const DFC_BUTTON As Integer = 4
  Private Const DFCS_BUTTONCHECK As Integer = &H0
  Private Const DFCS_BUTTONCHECKED As Integer = &H400

  ''' <summary>
  ''' Paint reads this grid's Font and Name on every cell, so it must be set before the first paint.
  ''' </summary>
  Private m_Owner As DataGrid
  Private m_Name As String
  Private m_WidthExt As Integer
  Private m_VarType As Integer
  ''' <summary>
  ''' A non-empty value makes numeric cells raise GetNumberDecimals. The field itself is passed
  ''' ByRef, so a handler's change is kept for later rows.
  ''' </summary>
  Private m_NumberDecimals As String
  Private m_NumberGroup As Boolean
  Private m_Align As Integer
  Private m_DateSeparator As Char
  ''' <summary>
  ''' Name receives the grid's name, not the column's. NumberDecimalsValue comes in as 0 and gives
  ''' the number of decimal places to show.
  ''' </summary>
  Public Event GetNumberDecimals(ByVal Name As String,
                                 ByVal RowIndex As Integer,
                                 ByRef NumberDecimals As String,
                                 ByRef NumberDecimalsValue As Integer)

  ''' <summary>
  ''' Raised after the text is built and before it is measured, so replaced TextData is what gets
  ''' aligned and drawn.
  ''' </summary>
  Public Event CellFormat(ByVal GridName As String,
                          ByVal ColumnName As String,
                          ByRef TextData As String,
                          ByRef RowData As DataRowView)

  ''' <summary>
  ''' The colours come in from the grid's brushes and the size and style from the grid font;
  ''' whatever the handler leaves in them is used to paint.
  ''' </summary>
  Public Event CellPaint(ByVal GridName As String,
                         ByVal ColumnName As String,
                         ByRef BackColor As System.Drawing.Color,
                         ByRef ForeColor As System.Drawing.Color,
                         ByRef TextFontSize As Single,
                         ByRef TextFontStyle As System.Drawing.FontStyle,
                         ByRef RowData As DataRowView)

  Public WriteOnly Property Owner() As DataGrid
    Set(ByVal Value As DataGrid)
      m_Owner = Value
    End Set
  End Property

  Public Property Name() As String
    Get
      Return m_Name
    End Get
    Set(ByVal Value As String)
      m_Name = Value
    End Set
  End Property

  Public Property WidthExt() As Integer
    Get
      Return m_WidthExt
    End Get
    Set(ByVal Value As Integer)
      m_WidthExt = Value
    End Set
  End Property

  Public WriteOnly Property VarType() As Integer
    Set(ByVal Value As Integer)
      m_VarType = Value
    End Set
  End Property

  Public WriteOnly Property NumberDecimals() As String
    Set(ByVal Value As String)
      m_NumberDecimals = Value
    End Set
  End Property

  Public WriteOnly Property NumberGroup() As Boolean
    Set(ByVal Value As Boolean)
      m_NumberGroup = Value
    End Set
  End Property

  Public WriteOnly Property Align() As Integer
    Set(ByVal Value As Integer)
      m_Align = Value
    End Set
  End Property

  Public WriteOnly Property DateSeparator() As Char
    Set(ByVal Value As Char)
      m_DateSeparator = Value
    End Set
  End Property

  'Called by the Paint and Edit methods to draw contents of the cell
  Protected Overloads Overrides Sub Paint(ByVal g As System.Drawing.Graphics,
                                          ByVal bounds As System.Drawing.Rectangle,
                                          ByVal source As CurrencyManager,
                                          ByVal rowNum As Integer,
                                          ByVal backBrush As System.Drawing.Brush,
                                          ByVal foreBrush As System.Drawing.Brush,
                                          ByVal alignToRight As Boolean)

    ' Zero-width cells skip all drawing and raise no events.
    If bounds.Width = 0 Then Exit Sub

    Dim BackColor As System.Drawing.Color
    Dim BackColorPaint As System.Drawing.SolidBrush
    Dim ForeColor As System.Drawing.Color
    Dim ForeColorPaint As System.Drawing.SolidBrush
    Dim NumberDecimalsValue As Integer
    Dim CellTextFormat As String
    Dim CellValue As Object
    Dim CellText As String
    Dim CellFont As System.Drawing.Font
    Dim CellFontSize As Single
    Dim CellFontStyle As System.Drawing.FontStyle
    Dim CellSize As New System.Drawing.SizeF()
    Dim CellPosX As Integer
    Dim CellPosY As Integer
    Dim RowData As DataRowView
    Dim rc As RECT

    ' Both brushes are cast to SolidBrush, so the grid must pass solid brushes or the cast throws.
    BackColor = CType(backBrush, System.Drawing.SolidBrush).Color
    ForeColor = CType(foreBrush, System.Drawing.SolidBrush).Color
    CellFontSize = CType(m_Owner.Font.Size, Single)
    CellFontStyle = m_Owner.Font.Style
    ' Separate brushes let the colours be replaced after CellPaint without changing the brushes
    ' the grid passed in.
    BackColorPaint = New System.Drawing.SolidBrush(BackColor)
    ForeColorPaint = New System.Drawing.SolidBrush(ForeColor)

    ' Get the Value of the cell (Column must be bound)
    CellValue = PropertyDescriptor.GetValue(source.List(rowNum))

    ' Get the Data of the Row
    RowData = CType(source.List(rowNum), DataRowView)

    Select Case m_VarType

      Case GoMaskCE.eVarType.VarBoolean
        'assume boolean
        'to draw a boolean use the following definitions
        Const DFC_BUTTON As Integer = 4
        Const DFCS_BUTTONCHECK As Integer = &H0
        Const DFCS_BUTTONCHECKED As Integer = &H400

        Dim dc As System.IntPtr
        'First make a rectangle around the control
        rc.Left = bounds.X
        ' Turns bounds into edges, for example X 10, Y 20, width 30, height 16 gives left 10, top
        ' 20, right 40, bottom 36.
        rc.Top = bounds.Y
        rc.Right = rc.Left + bounds.Width
        rc.Bottom = rc.Top + bounds.Height
        ' Only the back colour from this event is used for check boxes; fore colour, font size and
        ' style changes have no effect here.
        RaiseEvent CellPaint(m_Owner.Name,
                             m_Name,
                             BackColor,
                             ForeColor,
                             CellFontSize,
                             CellFontStyle,
                             RowData)
        BackColorPaint.Color = BackColor
        g.FillRectangle(BackColorPaint, bounds.X, bounds.Y, bounds.Width, bounds.Height)
        ' Disposed here because this branch exits before the shared disposal at the end.
        BackColorPaint.Dispose()
        ForeColorPaint.Dispose()
        ' Taken after FillRectangle: the Graphics cannot draw while its DC is out.
        dc = g.GetHdc()

        'Now draw the checkbox
        Try
          ' The value goes through CBool, so a numeric 0 draws an unchecked box and any other
          ' number a checked one.
          If CBool(CellValue) = True Then
            ' Draw a checked checkbox
            DrawFrameControl(dc, rc, DFC_BUTTON, DFCS_BUTTONCHECKED)
          Else
            ' Draw an unchecked checkbox
            DrawFrameControl(dc, rc, DFC_BUTTON, DFCS_BUTTONCHECK)
          End If
        Catch ex As DllNotFoundException
          ' coredll.dll is on Windows CE only: elsewhere the same check box is drawn here.
          g.ReleaseHdc(dc)
          ' IIf returns Object, which is converted to a ButtonState for the drawing call.
          ControlPaint.DrawCheckBox(g, bounds, IIf(CBool(CellValue), ButtonState.Checked, ButtonState.Normal))
          Exit Sub
        End Try

        ' Normal path: hand the DC back before leaving, since the text drawing below is skipped.
        g.ReleaseHdc(dc)

        Exit Sub

      Case GoMaskCE.eVarType.VarString
        ' A DBNull value is not Nothing; its ToString gives an empty string.
        If CellValue Is Nothing Then
          CellText = ""
        Else
          CellText = CellValue.ToString
        End If

      Case GoMaskCE.eVarType.VarDate
        If CellValue Is Nothing Then
          CellText = "00000000"
        Else
          ' The value is read as eight digits, year, month and day, padded with zeros. With
          ' separator '/', 12345678 shows as 78/56/1234 and a four-digit 1234 becomes 12340000,
          ' shown as 00/00/1234.
          CellText = CellValue.ToString.PadRight(8, CChar("0"))
        End If
        CellText = CellText.Substring(6, 2) & m_DateSeparator & CellText.Substring(4, 2) & m_DateSeparator & CellText.Substring(0, 4)

      Case GoMaskCE.eVarType.VarDateShort
        If CellValue Is Nothing Then
          CellText = "00000000"
        Else
          CellText = CellValue.ToString.PadRight(8, CChar("0"))
        End If
        ' Uses only the first six digits, year then month: 123456 pads to 12345600 and shows as
        ' 56/1234 with separator '/'.
        CellText = CellText.Substring(4, 2) & m_DateSeparator & CellText.Substring(0, 4)

      Case Else
        ' Reset for every cell so no decimals are shown unless the handler supplies a count.
        NumberDecimalsValue = 0
        If m_NumberDecimals <> "" Then
          RaiseEvent GetNumberDecimals(m_Owner.Name,
                                       rowNum,
                                       m_NumberDecimals,
                                       NumberDecimalsValue)
        End If

        ' The format builds up: "##0" shows at least one digit, grouping makes it "#,##0", and two
        ' decimals make "#,##0.00", so 1234.5 prints as 1,234.50 with the current culture's
        ' separators.
        CellTextFormat = "##0"
        If m_NumberGroup = True Then
          CellTextFormat = "#," + CellTextFormat
        End If
        If NumberDecimalsValue <> 0 Then
          CellTextFormat = CellTextFormat + "." + New String("0"c, NumberDecimalsValue)
        End If
        CellText = Format(CellValue, CellTextFormat)

    End Select

    RaiseEvent CellFormat(m_Owner.Name,
                          m_Name,
                          CellText,
                          RowData)

    CellSize = g.MeasureString(CellText, m_Owner.Font)
    ' Integer division centres vertically: Y 20, height 16 and text height 13 give 20 + 3 \ 2 =
    ' 21.
    CellPosY = bounds.Y + (bounds.Height - CInt(CellSize.Height)) \ 2
    ' Center centres and Right right-aligns; anything else left-aligns. The side alignments keep a
    ' 2-pixel margin.
    Select Case m_Align
      ' For X 10, width 60 and text width 20: Center gives 30, Right gives 10 + 60 - 20 - 2 = 48,
      ' and Left gives 12.
      Case GoMaskCE.ePosition.Center
        CellPosX = bounds.X + (bounds.Width - CInt(CellSize.Width)) \ 2
      Case GoMaskCE.ePosition.Right
        CellPosX = bounds.X + bounds.Width - CInt(CellSize.Width) - 2
      Case Else
        CellPosX = bounds.X + 2
    End Select

    ' Position was measured with the grid font before this event, so a font size changed here does
    ' not move the text.
    RaiseEvent CellPaint(m_Owner.Name,
                         m_Name,
                         BackColor,
                         ForeColor,
                         CellFontSize,
                         CellFontStyle,
                         RowData)
    BackColorPaint.Color = BackColor
    ForeColorPaint.Color = ForeColor
    ' A new font per cell, from the grid's font family with the event's size and style; it is
    ' disposed after drawing.
    CellFont = New System.Drawing.Font(m_Owner.Font.Name, CellFontSize, CellFontStyle)

    ' The background is filled first so the text is drawn on top of it.
    g.FillRectangle(BackColorPaint, bounds.X, bounds.Y, bounds.Width, bounds.Height)
    g.DrawString(CellText, CellFont, ForeColorPaint, CellPosX, CellPosY)
    BackColorPaint.Dispose()
    ForeColorPaint.Dispose()
    CellFont.Dispose()

  End Sub

End Class
