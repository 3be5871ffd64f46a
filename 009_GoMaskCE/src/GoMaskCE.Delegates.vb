Imports System.ComponentModel

' The rest of GoMaskCE: the constructor, the fields and field properties the other pieces and the
' host forms use, the event delegates, and the members GoControlCE and GoDataGridColumnStyle lack.
Partial Public Class GoMaskCE
    Inherits System.Windows.Forms.UserControl

    Private Const KeyFunction_Height As Integer = 36

    Private m_FontPack As String
    Private m_TabControlHeight As Integer
    Private m_TabControlIndex As Integer
    ''' <summary>
    ''' The back color a disabled field's table label takes in the Enabled setter, in place of the
    ''' field's TableBackColor.
    ''' </summary>
    Private m_BackColor As Color
    ''' <summary>
    ''' Backing store for ProcState; nothing in these members reads it.
    ''' </summary>
    Private m_ProcState As eProcState

    ''' <summary>
    ''' Creates the name-keyed collections that every property below looks up: fields in m_Controls,
    ''' pages in m_ControlsPage, and m_SearchKeys. They must exist before any lookup. A lookup with
    ''' an unknown name raises an ArgumentException from Collection.Item, and Collection keys match
    ''' regardless of case. The Paint handler is attached here, so each instance draws through
    ''' GoMaskCE_Paint from the start.
    ''' </summary>
    Public Sub New()
        m_Controls = New Collection
        m_ControlsPage = New Collection
        m_SearchKeys = New Collection
        AddHandler Me.Paint, AddressOf GoMaskCE_Paint
    End Sub

#Region " Delegates "
    ''' <summary>
    ''' Most handlers return their answer through ByRef parameters (Cancel, FocusNextControl, Text,
    ''' Value1..Value9, GridBindingSource, Deleting, Validating, the colors and font of a cell), so
    ''' whoever raises the event reads those variables back after the call instead of a return
    ''' value.
    ''' </summary>
    Public Delegate Sub ClosingEventHandler(ByRef Cancel As Boolean)
    Public Delegate Sub RowSelectedEventHandler(ByVal Name As String, ByRef Sender As DataGrid, ByRef Cancel As Boolean)
    Public Delegate Sub CurrentCellChangedEventHandler(ByVal Name As String, ByVal RowNumber As Integer, ByVal ColumnNumber As Integer)
    ''' <summary>
    ''' The handler chooses the decimal places through the ByRef NumberDecimals; Name identifies the
    ''' field asking.
    ''' </summary>
    Public Delegate Sub GetNumberDecimalsEventHandler(ByVal Name As String, ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String, ByRef NumberDecimals As Short)
    ''' <summary>
    ''' TextData is ByRef, so the handler can replace the text shown for a cell; RowData gives it
    ''' the whole row for the decision.
    ''' </summary>
    Public Delegate Sub CellFormatEventHandler(ByVal GridName As String, ByVal ColumnName As String, ByRef TextData As String, ByRef RowData As DataRowView)
    Public Delegate Sub CellPaintEventHandler(ByVal GridName As String, ByVal ColumnName As String, ByRef BackColor As Color, ByRef ForeColor As Color, ByRef TextFontSize As Single, ByRef TextFontStyle As FontStyle, ByRef RowData As DataRowView)
    Public Delegate Sub BarCodeSuffixChangedEventHandler(ByVal Name As String, ByRef FocusNextControl As String)
    Public Delegate Sub ClickEventHandler(ByVal Name As String)
    Public Delegate Sub CloseEventHandler()
    Public Delegate Sub SearchTableEventHandler(ByVal Name As String, ByVal TableName As String, ByVal ReturnField As String, ByVal Value1 As String, ByVal Value2 As String, ByVal Value3 As String, ByVal Value4 As String, ByVal Value5 As String, ByVal Value6 As String, ByRef Text As String, ByRef Cancel As Boolean)
    Public Delegate Sub SearchGridEventHandler(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean)
    Public Delegate Sub GridBindEventHandler(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As BindingSource, ByRef Cancel As Boolean)
    Public Delegate Sub KeyFunctionEventHandler(ByVal Name As String, ByVal KeyFunctionName As String, ByVal KeyCode As String, ByRef FocusControlName As String, ByRef Cancel As Boolean)
    Public Delegate Sub SearchingDirectGridEventHandler(ByVal Name As String, ByRef Cancel As Boolean)
    ''' <summary>
    ''' Validating1 and Validating2 share one signature; each hands back an eValidating result and
    ''' may name the control to focus next.
    ''' </summary>
    Public Delegate Sub Validating1EventHandler(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As eValidating)
    Public Delegate Sub Validating2EventHandler(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As eValidating)
    Public Delegate Sub RowDeletingEventHandler(ByVal Name As String, ByRef Sender As DataGrid, ByRef Deleting As eDeleting)
    Public Delegate Sub RowDeleteEventHandler(ByVal Name As String, ByRef Sender As DataGrid, ByRef Cancel As Boolean)
    Public Delegate Sub GotFocusStartEventHandler(ByVal Name As String)
    Public Delegate Sub GotFocusEndEventHandler(ByVal Name As String)
    Public Delegate Sub KeyEscapeEventHandler(ByVal Name As String, ByRef FocusNextControl As String, ByRef Cancel As Boolean)
#End Region

#Region " Properties "
    ''' <summary>Definition file name, read from the Forms folder beside the program.</summary>
    Public Property FileDef() As String
        Get
            Return m_FileDef
        End Get
        Set(ByVal value As String)
            m_FileDef = value
        End Set
    End Property

    Public Property Language() As String
        Get
            Return m_Language
        End Get
        Set(ByVal value As String)
            m_Language = value
        End Set
    End Property

    ''' <summary>"Font,Size,Face,Label,Text,Grid,LabelBox,Button,CheckBox" as InitializeControls reads it.</summary>
    Public Property FontPack() As String
        Get
            Return m_FontPack
        End Get
        Set(ByVal value As String)
            m_FontPack = value
        End Set
    End Property

    Public Property ProcState() As eProcState
        Get
            Return m_ProcState
        End Get
        Set(ByVal value As eProcState)
            m_ProcState = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the field object itself. DirectCast raises InvalidCastException if the stored item
    ''' is not a GoControlCE.
    ''' </summary>
    Public ReadOnly Property ControlCE(ByVal Name As String) As GoControlCE
        Get
            Return DirectCast(m_Controls.Item(Name), GoControlCE)
        End Get
    End Property

    ''' <summary>
    ''' The field's value; with a ColumnName, the cell of that grid column in row RowIndex (-1: the
    ''' current row). Setting it shows the value in the field, formatted unless Formatted is False.
    ''' </summary>
    Public Property Value(ByVal Name As String, Optional ByVal Formatted As Boolean = True, Optional ByVal RowIndex As Integer = -1, Optional ByVal ColumnName As String = "") As Object
        Get
            ' The read is resolved in a fixed order: a grid cell when ColumnName is given, then
            ' the live Checked state of a built check box, then the stored Value. For example,
            ' Value("Lines", , 2, "Price") returns the DbField of column Price in row 2 of that
            ' grid's binding source.
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            ' The column is found by name but the row is indexed by that column's DbField, so a
            ' column's name and its data field may differ.
            If ColumnName <> "" Then Return GridRowData(TmpControlCE, RowIndex).Item(TmpControlCE.Item(ColumnName).DbField)
            ' The check box is read from the control rather than the stored Value, so a click the
            ' user made is seen even though the stored Value was not updated. VB's And evaluates
            ' both tests.
            If TmpControlCE.ControlType = eControlType.CheckBox And TmpControlCE.ControlIndex <> -1 Then
                Return DirectCast(TmpControlCE.Container(TmpControlCE.ControlIndex), CheckBox).Checked
            End If
            Return TmpControlCE.Value
        End Get
        Set(ByVal value As Object)
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            ' A cell write goes straight into the bound row; neither the field's stored Value nor
            ' any control it shows is touched here.
            If ColumnName <> "" Then
                GridRowData(TmpControlCE, RowIndex).Item(TmpControlCE.Item(ColumnName).DbField) = value
                Exit Property
            End If
            ' Nothing becomes the field's empty value, as an empty text does.
            TmpControlCE.Value = If(value, TextToValue(TmpControlCE, ""))
            ' ControlIndex -1 means no control has been built for the field, so only the stored
            ' value is kept.
            If TmpControlCE.ControlIndex = -1 Then Exit Property
            If TmpControlCE.ControlType = eControlType.CheckBox Then
                ' CBool is applied to the value passed in, not to the substitute above; Nothing
                ' gives False.
                DirectCast(TmpControlCE.Container(TmpControlCE.ControlIndex), CheckBox).Checked = CBool(value)
            Else
                ' Pushes the stored Value, not the raw argument, into the control, formatted or as
                ' is according to Formatted.
                ValueToControl(TmpControlCE, Formatted)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Turns RowIndex -1 into the grid's CurrentRowIndex and then takes that position in
    ''' GridBindingSource. This needs a built grid (ControlIndex not -1) whose row numbers match the
    ''' binding source order.
    ''' </summary>
    Private Function GridRowData(ByVal ControlCE As GoControlCE, ByVal RowIndex As Integer) As DataRowView
        If RowIndex = -1 Then RowIndex = DirectCast(ControlCE.Container(ControlCE.ControlIndex), DataGrid).CurrentRowIndex
        Return DirectCast(ControlCE.GridBindingSource.Item(RowIndex), DataRowView)
    End Function

    ''' <summary>The value as the field shows it when formatted.</summary>
    Public ReadOnly Property TextValue(ByVal Name As String) As String
        Get
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)
            ' Formats the stored Value, so this can differ from the text currently typed into the
            ' control.
            Return ValueToText(TmpControlCE, TmpControlCE.Value, True, 0, 0)
        End Get
    End Property

    Public Overloads Property Enabled(ByVal Name As String) As Boolean
        Get
            Return DirectCast(m_Controls.Item(Name), GoControlCE).Enabled
        End Get
        Set(ByVal value As Boolean)
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            ' The flag is stored first, so the getter, which reads the flag rather than the
            ' control, stays right even before the control exists.
            TmpControlCE.Enabled = value
            ' With no real control, only the stored flag is kept.
            If TmpControlCE.ControlIndex = -1 Then Exit Property
            CType(TmpControlCE.Container(TmpControlCE.ControlIndex), Control).Enabled = value
            ' A text box may own a search picture and a table label, and both follow the enabled
            ' state of the box.
            If TmpControlCE.ControlType = eControlType.TextBox Then
                If TmpControlCE.SearchPictureIndex <> -1 Then CType(TmpControlCE.Container(TmpControlCE.SearchPictureIndex), Control).Enabled = value
                If TmpControlCE.TableIndex <> -1 Then
                    With CType(TmpControlCE.Container(TmpControlCE.TableIndex), Label)
                        .Enabled = value
                        ' An enabled label gets TableBackColor back and a disabled one takes
                        ' m_BackColor. IIf evaluates both colors and returns an Object.
                        .BackColor = IIf(value, TmpControlCE.TableBackColor, m_BackColor)
                    End With
                End If
            End If
        End Set
    End Property

    ''' <summary>Changes the kind of field; takes effect when InitializeControls builds the screen.</summary>
    Public Property ControlType(ByVal Name As String) As eControlType
        Get
            Return DirectCast(m_Controls.Item(Name), GoControlCE).ControlType
        End Get
        Set(ByVal value As eControlType)
            ' Only the stored kind changes; no control is rebuilt here.
            DirectCast(m_Controls.Item(Name), GoControlCE).ControlType = value
        End Set
    End Property

    Public Property LabelText(ByVal Name As String) As String
        Get
            Return DirectCast(m_Controls.Item(Name), GoControlCE).LabelText
        End Get
        Set(ByVal value As String)
            Dim TmpControlCE As GoControlCE = DirectCast(m_Controls.Item(Name), GoControlCE)

            TmpControlCE.LabelText = value
            ' The stored text is kept in every case; the visible label is updated only when one
            ' has been built (LabelIndex not -1).
            If TmpControlCE.LabelIndex <> -1 Then CType(TmpControlCE.Container(TmpControlCE.LabelIndex), Label).Text = value
        End Set
    End Property

    ''' <summary>Character code that ends a barcode read; with no Name it applies to every field.</summary>
    Public WriteOnly Property TextBarCodeSuffix(Optional ByVal Name As String = "") As Integer
        Set(ByVal value As Integer)
            Dim TmpControlCE As GoControlCE

            ' Each item of m_Controls is treated as a GoControlCE. The name match ignores case,
            ' and with no Name every field gets the suffix. Only the stored setting changes.
            For Each TmpControlCE In m_Controls
                If Name = "" OrElse StrComp(TmpControlCE.Name, Name, CompareMethod.Text) = 0 Then TmpControlCE.TextBarCodeSuffix = value
            Next
        End Set
    End Property

    ''' <summary>Layout expression of the height ("2X", "30", "Me.Height-40"), of a grid column when ColumnName is given.</summary>
    Public Property ControlHeight(ByVal Name As String, Optional ByVal ColumnName As String = "") As String
        Get
            ' The column is reached through GoControlCE.Item, that is GridColumn(ColumnName), and
            ' its own HeightText is returned instead of the grid's.
            If ColumnName <> "" Then Return DirectCast(m_Controls.Item(Name), GoControlCE).Item(ColumnName).HeightText
            Return DirectCast(m_Controls.Item(Name), GoControlCE).HeightText
        End Get
        Set(ByVal value As String)
            ' Both setters only replace the stored layout text; no size is changed on any control
            ' here.
            If ColumnName <> "" Then
                DirectCast(m_Controls.Item(Name), GoControlCE).Item(ColumnName).HeightText = value
            Else
                DirectCast(m_Controls.Item(Name), GoControlCE).HeightText = value
            End If
        End Set
    End Property

    ''' <summary>Layout expression of the width ("40%Grid", "120"), of a grid column when ColumnName is given.</summary>
    Public Property ControlWidth(ByVal Name As String, Optional ByVal ColumnName As String = "") As String
        Get
            If ColumnName <> "" Then Return DirectCast(m_Controls.Item(Name), GoControlCE).Item(ColumnName).WidthText
            Return DirectCast(m_Controls.Item(Name), GoControlCE).WidthText
        End Get
        Set(ByVal value As String)
            If ColumnName <> "" Then
                DirectCast(m_Controls.Item(Name), GoControlCE).Item(ColumnName).WidthText = value
            Else
                DirectCast(m_Controls.Item(Name), GoControlCE).WidthText = value
            End If
        End Set
    End Property

    ''' <summary>The page's search key; setting it shows and focuses the search field of that key.</summary>
    Public Property SearchKeyPage(Optional ByVal Page As String = "") As String
        Get
            ' The page is looked up by name in m_ControlsPage, so an unknown page raises the
            ' Collection's ArgumentException.
            Return DirectCast(m_ControlsPage.Item(Page), GoControlPageCE).SearchKey
        End Get
        Set(ByVal value As String)
            DirectCast(m_ControlsPage.Item(Page), GoControlPageCE).SearchKey = value
            ' The key is stored before SearchKeySetControls runs, so that call works from the new
            ' key.
            SearchKeySetControls(Page)
        End Set
    End Property
#End Region

End Class

Partial Public Class GoControlCE
    ''' <summary>The grid column of that name.</summary>
    Public ReadOnly Property Item(ByVal Name As String) As GoControlGridColumnCE
        Get
            ' Forwards to GridColumn, which lets Value, ControlHeight and ControlWidth write
            ' Item(ColumnName) for a column.
            Return GridColumn(Name)
        End Get
    End Property
End Class

' The members the desktop DataGridColumnStyle requires besides Paint: the grid only shows values.
Partial Public Class GoDataGridColumnStyle
    ''' <summary>
    ''' Abort and Edit do nothing, so no cell editor is ever opened.
    ''' </summary>
    Protected Overrides Sub Abort(ByVal rowNum As Integer)
    End Sub

    ''' <summary>
    ''' Reports success to the grid on every call without writing anything back to the data source.
    ''' </summary>
    Protected Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
        Return True
    End Function

    Protected Overloads Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As Rectangle, ByVal [readOnly] As Boolean, ByVal displayText As String, ByVal cellIsVisible As Boolean)
    End Sub

    ''' <summary>
    ''' Minimum and preferred height are both the owner's font height plus 2; with a font 13 high a
    ''' row is 15 high, so rows do not grow with their content.
    ''' </summary>
    Protected Overrides Function GetMinimumHeight() As Integer
        Return m_Owner.Font.Height + 2
    End Function

    Protected Overrides Function GetPreferredHeight(ByVal g As Graphics, ByVal value As Object) As Integer
        Return m_Owner.Font.Height + 2
    End Function

    Protected Overrides Function GetPreferredSize(ByVal g As Graphics, ByVal value As Object) As Size
        ' Keeps the column's current Width and uses the same height as the two functions above.
        Return New Size(Width, m_Owner.Font.Height + 2)
    End Function

    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer)
        ' The four-argument paint passes alignToRight False, and the five-argument one adds
        ' brushes made from the owner's back and fore colors. Both end in the overload that takes
        ' brushes.
        Paint(g, bounds, source, rowNum, False)
    End Sub

    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal alignToRight As Boolean)
        Paint(g, bounds, source, rowNum, New SolidBrush(m_Owner.BackColor), New SolidBrush(m_Owner.ForeColor), alignToRight)
    End Sub
End Class
