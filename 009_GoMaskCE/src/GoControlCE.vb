' Holds the description of one form control as plain settable values. These cover its kind, its
' position and size (each as a number and as text), its colours and font, and its text-box
' formatting. They also cover an attached label, a table area and search commands, and, for grids,
' a keyed set of column descriptions plus a BindingSource built on first use. The constructor
' gives every field a default and works out from the control kind whether the control takes focus.
' Setting ControlType later recomputes that flag, while setting ControlWithFocus directly
' overrides it until the next ControlType change. Apart from ControlType, KeyFunctionAdd,
' GridBindingSource and the grid-column members, every property just stores what it is given.
' Callers therefore have to keep the numeric and text twins, Value and ValuePrevious, and Visible
' and Hidden consistent themselves.
Option Explicit On
Option Strict On

Public Class GoControlCE
	#REGION "DECLARATIONS"
    Private m_Name As String
    Private m_Index As Integer
    Private m_ControlType As eControlType
    ''' <summary>
    ''' Starts at -1 in the constructor, unlike m_Index, which starts at 0.
    ''' </summary>
    Private m_ControlIndex As Integer
    ''' <summary>
    ''' Derived from the control kind: True for TextBox, DataGrid and Button. It is recomputed each
    ''' time ControlType is set, so a value written through ControlWithFocus lasts only until the
    ''' next ControlType assignment.
    ''' </summary>
    Private m_ControlWithFocus As Boolean
    Private m_Page As String
    ''' <summary>
    ''' Each numeric position or size field has a separate text twin (m_TopText, m_LeftText,
    ''' m_HeightText, m_WidthText). No setter converts one into the other, so a caller changing one
    ''' must update the other if both are read.
    ''' </summary>
    Private m_Top As Integer
    Private m_TopText As String
    Private m_Left As Integer
    Private m_LeftText As String
    Private m_Height As Integer
    Private m_HeightText As String
    Private m_Width As Integer
    Private m_WidthText As String
    ''' <summary>
    ''' Stored next to m_Value, but nothing in this class checks that the object in m_Value matches
    ''' this declared type.
    ''' </summary>
    Private m_VarType As eVarType
    Private m_Text As String
    ''' <summary>
    ''' Can hold any type, including Nothing, which is its starting value.
    ''' </summary>
    Private m_Value As Object
    ''' <summary>
    ''' Never filled from m_Value by this class. A caller that needs the old value must copy Value
    ''' here before overwriting it.
    ''' </summary>
    Private m_ValuePrevious As Object
    Private m_Font As System.Drawing.Font
    Private m_BackColor As System.Drawing.Color
    Private m_ForeColor As System.Drawing.Color
    Private m_BorderColor As System.Drawing.Color
    Private m_BorderWidth As Integer
    Private m_KeyCode As String
    Private m_Resource As String
    ''' <summary>
    ''' One comma-separated string of names. KeyFunctionAdd appends to it and HasKeyFunction
    ''' searches it, while the KeyFunction setter replaces the whole list at once.
    ''' </summary>
    Private m_KeyFunction As String
    Private m_Enabled As Boolean
    ''' <summary>
    ''' m_Visible and m_Hidden are independent flags. Setting one never changes the other, and they
    ''' start as True and False.
    ''' </summary>
    Private m_Visible As Boolean
    Private m_Hidden As Boolean
    ''' <summary>
    ''' A plain flag that this class only stores. Any meaning it has comes from callers reading and
    ''' writing ValidatingExecuting.
    ''' </summary>
    Private m_ValidatingExecuting As Boolean

    Private m_TextTop As Integer
    Private m_TextLeft As Integer
    Private m_TextHeight As Integer
    Private m_TextWidth As Integer
    ''' <summary>
    ''' Kept apart from m_TextWidth, and m_TextWidthText is a third, text form. None of the three is
    ''' derived from another here.
    ''' </summary>
    Private m_TextWidthExt As Integer
    Private m_TextWidthText As String
    Private m_TextMaxLength As Integer
    Private m_TextMaxLengthBox As Integer
    ''' <summary>
    ''' The decimals setting exists both as text here and as the integer in
    ''' m_TextNumberDecimalsValue. Neither setter updates the other.
    ''' </summary>
    Private m_TextNumberDecimals As String
    Private m_TextNumberDecimalsValue As Integer
    Private m_TextNumberGroup As Boolean
    Private m_TextUpper As Boolean
    ''' <summary>
    ''' The constructor casts 0 to ePosition instead of naming a member, so the default is whichever
    ''' member has value 0.
    ''' </summary>
    Private m_TextAlign As ePosition
    ''' <summary>
    ''' The only text flag that starts as True; the other text Boolean fields start False.
    ''' </summary>
    Private m_TextEmpty As Boolean
    Private m_TextReadOnly As Boolean
    Private m_TextBarCode As Boolean
    Private m_TextBarCodeSuffix As Integer

    Private m_LabelTop As Integer
    Private m_LabelLeft As Integer
    Private m_LabelHeight As Integer
    Private m_LabelWidth As Integer
    Private m_LabelWidthText As String
    ''' <summary>
    ''' Defaults to ePosition.Left, while the table area defaults to ePosition.Right.
    ''' </summary>
    Private m_LabelPosition As ePosition
    Private m_LabelText As String
    Private m_LabelFont As System.Drawing.Font
    Private m_LabelBackColor As System.Drawing.Color
    Private m_LabelForeColor As System.Drawing.Color
    ''' <summary>
    ''' -1 from the constructor, like m_TableIndex and m_SearchPictureIndex.
    ''' </summary>
    Private m_LabelIndex As Integer

    Private m_TableTop As Integer
    Private m_TableLeft As Integer
    Private m_TableHeight As Integer
    Private m_TableHeightText As String
    Private m_TableWidth As Integer
    Private m_TableWidthText As String
    Private m_TablePosition As ePosition
    Private m_TableFont As System.Drawing.Font
    Private m_TableBackColor As System.Drawing.Color
    Private m_TableForeColor As System.Drawing.Color
    Private m_TableBorderColor As System.Drawing.Color
    Private m_TableIndex As Integer

    Private m_SearchKey As String
    Private m_SearchTableCommand As String
    Private m_SearchGridCommand As String
    Private m_SearchPictureIndex As Integer

    Private m_GridSearch As Boolean
    Private m_GridTableName As String
    Private m_GridRowDelete As Boolean
    ''' <summary>
    ''' Created on first access to GridBindingSource and passed to the BindingSource constructor, so
    ''' the binding source is registered in it.
    ''' </summary>
    Private m_GridComponents As System.ComponentModel.Container
    Private m_GridBind As String
    ''' <summary>
    ''' Nothing until GridBindingSource is first read or written.
    ''' </summary>
    Private m_GridBindingSource As System.Windows.Forms.BindingSource
    Private m_HeaderBackColor As System.Drawing.Color
    Private m_HeaderForeColor As System.Drawing.Color
    Private m_SelectBackColor As System.Drawing.Color
    Private m_SelectForeColor As System.Drawing.Color
    ''' <summary>
    ''' A Visual Basic Collection, so positions are 1-based and items are keyed by column name. It
    ''' stays Nothing until a grid-column member first touches it.
    ''' </summary>
    Private m_GridColumns As Collection
    ''' <summary>
    ''' Untyped, so callers must cast it to whatever they stored.
    ''' </summary>
    Private m_Container As Object
	#END REGION
	#REGION "CONSTRUCTOR"
    ''' <summary>
    ''' Every field gets an explicit default here. All string fields start as "", and fonts,
    ''' m_Value, m_ValuePrevious, the grid container, the binding source, the column collection and
    ''' m_Container start as Nothing.
    ''' </summary>
    Public Sub New(ByVal ControlType As eControlType)
        m_ControlType = ControlType
        ' Or on Booleans evaluates all three comparisons. For DataGrid this gives False Or True Or
        ' False = True, and for any kind other than the three listed the flag is False.
        m_ControlWithFocus = ControlType = eControlType.TextBox Or ControlType = eControlType.DataGrid _
                          Or ControlType = eControlType.Button

        m_Name = ""
        m_Index = 0
        ' -1 rather than 0, matching m_LabelIndex, m_TableIndex and m_SearchPictureIndex below.
        m_ControlIndex = -1
        m_Page = ""
        m_Top = 0
        m_TopText = ""
        m_Left = 0
        m_LeftText = ""
        m_Height = 0
        m_HeightText = ""
        m_Width = 0
        m_WidthText = ""
        ' New controls are treated as strings until VarType is set.
        m_VarType = eVarType.VarString
        m_Text = ""
        m_Value = Nothing
        m_ValuePrevious = Nothing
        m_Font = Nothing
        ' Color.Empty is the "not set" colour for every colour field, including the label, table,
        ' header and selection colours.
        m_BackColor = Color.Empty
        m_ForeColor = Color.Empty
        m_BorderColor = Color.Empty
        m_BorderWidth = 0
        m_KeyCode = ""
        m_Resource = ""
        m_KeyFunction = ""
        ' Enabled and visible by default, and not hidden.
        m_Enabled = True
        m_Visible = True
        m_Hidden = False
        m_ValidatingExecuting = False

        m_TextTop = 0
        m_TextLeft = 0
        m_TextHeight = 0
        m_TextWidth = 0
        m_TextWidthExt = 0
        m_TextWidthText = ""
        m_TextMaxLength = 0
        m_TextMaxLengthBox = 0
        m_TextNumberDecimals = ""
        m_TextNumberDecimalsValue = 0
        m_TextNumberGroup = False
        m_TextUpper = False
        ' Casting 0 picks the ePosition member whose value is 0.
        m_TextAlign = CType(0, ePosition)
        m_TextEmpty = True
        m_TextReadOnly = False
        m_TextBarCode = False
        m_TextBarCodeSuffix = 0

        m_LabelTop = 0
        m_LabelLeft = 0
        m_LabelHeight = 0
        m_LabelWidth = 0
        m_LabelWidthText = ""
        ' Label defaults to the left side; the table area set below defaults to the right.
        m_LabelPosition = ePosition.Left
        m_LabelText = ""
        m_LabelFont = Nothing
        m_LabelBackColor = Color.Empty
        m_LabelForeColor = Color.Empty
        m_LabelIndex = -1

        m_TableTop = 0
        m_TableLeft = 0
        m_TableHeight = 0
        m_TableHeightText = ""
        m_TableWidth = 0
        m_TableWidthText = ""
        m_TablePosition = ePosition.Right
        m_TableFont = Nothing
        m_TableBackColor = Color.Empty
        m_TableForeColor = Color.Empty
        m_TableBorderColor = Color.Empty
        m_TableIndex = -1

        m_SearchKey = ""
        m_SearchTableCommand = ""
        m_SearchGridCommand = ""
        m_SearchPictureIndex = -1

        m_GridSearch = False
        m_GridTableName = ""
        m_GridRowDelete = False
        ' Left as Nothing so the container and binding source are built only when
        ' GridBindingSource is first used.
        m_GridComponents = Nothing
        m_GridBind = ""
        m_GridBindingSource = Nothing
        m_HeaderBackColor = Color.Empty
        m_HeaderForeColor = Color.Empty
        m_SelectBackColor = Color.Empty
        m_SelectForeColor = Color.Empty
        ' The column collection is also built lazily by the grid-column members, except
        ' GridColumnIndex, which expects it to exist.
        m_GridColumns = Nothing
        m_Container = Nothing
    End Sub
	#END REGION
	#REGION "PUBLIC"
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the plain properties, setting this also recalculates ControlWithFocus.
    ''' </summary>
    Public Property ControlType() As eControlType
        Get
            Return m_ControlType
        End Get
        Set(ByVal Value As eControlType)
            m_ControlType = Value
            ' Same rule as in the constructor. A change to Button makes ControlWithFocus True and
            ' a change to any unlisted kind makes it False, discarding any earlier direct
            ' assignment.
            m_ControlWithFocus = Value = eControlType.TextBox Or Value = eControlType.DataGrid _
                              Or Value = eControlType.Button
        End Set
    End Property

    Public Property ControlIndex() As Integer
        Get
            Return m_ControlIndex
        End Get
        Set(ByVal Value As Integer)
            m_ControlIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' A direct set here overrides the value derived from the kind, but only until ControlType is
    ''' assigned again.
    ''' </summary>
    Public Property ControlWithFocus() As Boolean
        Get
            Return m_ControlWithFocus
        End Get
        Set(ByVal Value As Boolean)
            m_ControlWithFocus = Value
        End Set
    End Property

    Public Property Page() As String
        Get
            Return m_Page
        End Get
        Set(ByVal Value As String)
            m_Page = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the number. TopText is not changed, and the same holds for Left, Height and
    ''' Width.
    ''' </summary>
    Public Property Top() As Integer
        Get
            Return m_Top
        End Get
        Set(ByVal Value As Integer)
            m_Top = Value
        End Set
    End Property

    Public Property TopText() As String
        Get
            Return m_TopText
        End Get
        Set(ByVal Value As String)
            m_TopText = Value
        End Set
    End Property

    Public Property Left() As Integer
        Get
            Return m_Left
        End Get
        Set(ByVal Value As Integer)
            m_Left = Value
        End Set
    End Property

    Public Property LeftText() As String
        Get
            Return m_LeftText
        End Get
        Set(ByVal Value As String)
            m_LeftText = Value
        End Set
    End Property

    Public Property Height() As Integer
        Get
            Return m_Height
        End Get
        Set(ByVal Value As Integer)
            m_Height = Value
        End Set
    End Property

    Public Property HeightText() As String
        Get
            Return m_HeightText
        End Get
        Set(ByVal Value As String)
            m_HeightText = Value
        End Set
    End Property

    Public Property Width() As Integer
        Get
            Return m_Width
        End Get
        Set(ByVal Value As Integer)
            m_Width = Value
        End Set
    End Property

    Public Property WidthText() As String
        Get
            Return m_WidthText
        End Get
        Set(ByVal Value As String)
            m_WidthText = Value
        End Set
    End Property

    Public Property VarType() As eVarType
        Get
            Return m_VarType
        End Get
        Set(ByVal Value As eVarType)
            m_VarType = Value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return m_Text
        End Get
        Set(ByVal Value As String)
            m_Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the new object. ValuePrevious is not updated, so callers that track changes must
    ''' copy the old value first.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return m_Value
        End Get
        Set(ByVal Value As Object)
            m_Value = Value
        End Set
    End Property

    Public Property ValuePrevious() As Object
        Get
            Return m_ValuePrevious
        End Get
        Set(ByVal Value As Object)
            m_ValuePrevious = Value
        End Set
    End Property

    Public Property Font() As System.Drawing.Font
        Get
            Return m_Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            m_Font = Value
        End Set
    End Property

    Public Property BackColor() As System.Drawing.Color
        Get
            Return m_BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_BackColor = Value
        End Set
    End Property

    Public Property ForeColor() As System.Drawing.Color
        Get
            Return m_ForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_ForeColor = Value
        End Set
    End Property

    Public Property BorderColor() As System.Drawing.Color
        Get
            Return m_BorderColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_BorderColor = Value
        End Set
    End Property

    Public Property BorderWidth() As Integer
        Get
            Return m_BorderWidth
        End Get
        Set(ByVal Value As Integer)
            m_BorderWidth = Value
        End Set
    End Property

    Public Property KeyCode() As String
        Get
            Return m_KeyCode
        End Get
        Set(ByVal Value As String)
            m_KeyCode = Value
        End Set
    End Property

    Public Property Resource() As String
        Get
            Return m_Resource
        End Get
        Set(ByVal Value As String)
            m_Resource = Value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the whole comma-separated list. Entries added earlier through KeyFunctionAdd are
    ''' lost unless they are part of the new string.
    ''' </summary>
    Public Property KeyFunction() As String
        Get
            Return m_KeyFunction
        End Get
        Set(ByVal Value As String)
            m_KeyFunction = Value
        End Set
    End Property
    ''' <summary>
    ''' Appends Name to the comma-separated KeyFunction list unless it is already there as a whole
    ''' entry. Name must not be Nothing.
    ''' </summary>
    Public Sub KeyFunctionAdd(ByVal Name As String)
        ' Example: from "" adding "F1" gives "F1", and adding "F2" then gives "F1,F2". Adding " f1
        ' " afterwards changes nothing, because HasKeyFunction matches it against "F1" after
        ' trimming and ignoring case.
        If Not HasKeyFunction(Name) Then
            ' The first entry is stored without a leading comma. Name is stored exactly as given,
            ' untrimmed, even though matching trims it.
            m_KeyFunction = CStr(IIf(m_KeyFunction = "", Name, m_KeyFunction & "," & Name))
        End If
    End Sub

    ''' <summary>
    ''' True when Name is a whole entry of the comma-separated KeyFunction list, ignoring case and
    ''' the spaces around entries.
    ''' </summary>
    Friend Function HasKeyFunction(ByVal Name As String) As Boolean
        ' m_KeyFunction must not be Nothing here, because Split is called on it. An empty list
        ' splits into one "" entry, so an empty or blank Name is reported as present and
        ' KeyFunctionAdd then adds nothing.
        For Each Entry As String In m_KeyFunction.Split(","c)
            ' Both sides are trimmed and compared ignoring case. With the list "F1, F2" and Name
            ' "f2", the entry " F2" trims to "F2" and matches.
            If String.Compare(Entry.Trim(), Name.Trim(), True) = 0 Then Return True
        Next
        ' Reached only when no entry matched. This includes a Name that is just part of an entry,
        ' such as "F" against "F1".
        Return False
    End Function

    Public Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
        Set(ByVal Value As Boolean)
            m_Enabled = Value
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Return m_Visible
        End Get
        Set(ByVal Value As Boolean)
            m_Visible = Value
        End Set
    End Property

    Public Property Hidden() As Boolean
        Get
            Return m_Hidden
        End Get
        Set(ByVal Value As Boolean)
            m_Hidden = Value
        End Set
    End Property

    Public Property ValidatingExecuting() As Boolean
        Get
            Return m_ValidatingExecuting
        End Get
        Set(ByVal Value As Boolean)
            m_ValidatingExecuting = Value
        End Set
    End Property

    Public Property TextTop() As Integer
        Get
            Return m_TextTop
        End Get
        Set(ByVal Value As Integer)
            m_TextTop = Value
        End Set
    End Property

    Public Property TextLeft() As Integer
        Get
            Return m_TextLeft
        End Get
        Set(ByVal Value As Integer)
            m_TextLeft = Value
        End Set
    End Property

    Public Property TextHeight() As Integer
        Get
            Return m_TextHeight
        End Get
        Set(ByVal Value As Integer)
            m_TextHeight = Value
        End Set
    End Property

    Public Property TextWidth() As Integer
        Get
            Return m_TextWidth
        End Get
        Set(ByVal Value As Integer)
            m_TextWidth = Value
        End Set
    End Property

    Public Property TextWidthExt() As Integer
        Get
            Return m_TextWidthExt
        End Get
        Set(ByVal Value As Integer)
            m_TextWidthExt = Value
        End Set
    End Property

    Public Property TextWidthText() As String
        Get
            Return m_TextWidthText
        End Get
        Set(ByVal Value As String)
            m_TextWidthText = Value
        End Set
    End Property

    Public Property TextMaxLength() As Integer
        Get
            Return m_TextMaxLength
        End Get
        Set(ByVal Value As Integer)
            m_TextMaxLength = Value
        End Set
    End Property

    Public Property TextMaxLengthBox() As Integer
        Get
            Return m_TextMaxLengthBox
        End Get
        Set(ByVal Value As Integer)
            m_TextMaxLengthBox = Value
        End Set
    End Property

    Public Property TextNumberDecimals() As String
        Get
            Return m_TextNumberDecimals
        End Get
        Set(ByVal Value As String)
            m_TextNumberDecimals = Value
        End Set
    End Property

    Public Property TextNumberDecimalsValue() As Integer
        Get
            Return m_TextNumberDecimalsValue
        End Get
        Set(ByVal Value As Integer)
            m_TextNumberDecimalsValue = Value
        End Set
    End Property

    Public Property TextNumberGroup() As Boolean
        Get
            Return m_TextNumberGroup
        End Get
        Set(ByVal Value As Boolean)
            m_TextNumberGroup = Value
        End Set
    End Property

    Public Property TextUpper() As Boolean
        Get
            Return m_TextUpper
        End Get
        Set(ByVal Value As Boolean)
            m_TextUpper = Value
        End Set
    End Property

    Public Property TextAlign() As ePosition
        Get
            Return m_TextAlign
        End Get
        Set(ByVal Value As ePosition)
            m_TextAlign = Value
        End Set
    End Property

    Public Property TextEmpty() As Boolean
        Get
            Return m_TextEmpty
        End Get
        Set(ByVal Value As Boolean)
            m_TextEmpty = Value
        End Set
    End Property

    Public Property TextReadOnly() As Boolean
        Get
            Return m_TextReadOnly
        End Get
        Set(ByVal Value As Boolean)
            m_TextReadOnly = Value
        End Set
    End Property

    Public Property TextBarCode() As Boolean
        Get
            Return m_TextBarCode
        End Get
        Set(ByVal Value As Boolean)
            m_TextBarCode = Value
        End Set
    End Property

    Public Property TextBarCodeSuffix() As Integer
        Get
            Return m_TextBarCodeSuffix
        End Get
        Set(ByVal Value As Integer)
            m_TextBarCodeSuffix = Value
        End Set
    End Property

    Public Property LabelTop() As Integer
        Get
            Return m_LabelTop
        End Get
        Set(ByVal Value As Integer)
            m_LabelTop = Value
        End Set
    End Property

    Public Property LabelLeft() As Integer
        Get
            Return m_LabelLeft
        End Get
        Set(ByVal Value As Integer)
            m_LabelLeft = Value
        End Set
    End Property

    Public Property LabelHeight() As Integer
        Get
            Return m_LabelHeight
        End Get
        Set(ByVal Value As Integer)
            m_LabelHeight = Value
        End Set
    End Property

    Public Property LabelWidth() As Integer
        Get
            Return m_LabelWidth
        End Get
        Set(ByVal Value As Integer)
            m_LabelWidth = Value
        End Set
    End Property

    Public Property LabelWidthText() As String
        Get
            Return m_LabelWidthText
        End Get
        Set(ByVal Value As String)
            m_LabelWidthText = Value
        End Set
    End Property

    Public Property LabelPosition() As ePosition
        Get
            Return m_LabelPosition
        End Get
        Set(ByVal Value As ePosition)
            m_LabelPosition = Value
        End Set
    End Property

    Public Property LabelText() As String
        Get
            Return m_LabelText
        End Get
        Set(ByVal Value As String)
            m_LabelText = Value
        End Set
    End Property

    Public Property LabelFont() As System.Drawing.Font
        Get
            Return m_LabelFont
        End Get
        Set(ByVal Value As System.Drawing.Font)
            m_LabelFont = Value
        End Set
    End Property

    Public Property LabelBackColor() As System.Drawing.Color
        Get
            Return m_LabelBackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_LabelBackColor = Value
        End Set
    End Property

    Public Property LabelForeColor() As System.Drawing.Color
        Get
            Return m_LabelForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_LabelForeColor = Value
        End Set
    End Property

    Public Property LabelIndex() As Integer
        Get
            Return m_LabelIndex
        End Get
        Set(ByVal Value As Integer)
            m_LabelIndex = Value
        End Set
    End Property

    Public Property TableTop() As Integer
        Get
            Return m_TableTop
        End Get
        Set(ByVal Value As Integer)
            m_TableTop = Value
        End Set
    End Property

    Public Property TableLeft() As Integer
        Get
            Return m_TableLeft
        End Get
        Set(ByVal Value As Integer)
            m_TableLeft = Value
        End Set
    End Property

    Public Property TableHeight() As Integer
        Get
            Return m_TableHeight
        End Get
        Set(ByVal Value As Integer)
            m_TableHeight = Value
        End Set
    End Property

    Public Property TableHeightText() As String
        Get
            Return m_TableHeightText
        End Get
        Set(ByVal Value As String)
            m_TableHeightText = Value
        End Set
    End Property

    Public Property TableWidth() As Integer
        Get
            Return m_TableWidth
        End Get
        Set(ByVal Value As Integer)
            m_TableWidth = Value
        End Set
    End Property

    Public Property TableWidthText() As String
        Get
            Return m_TableWidthText
        End Get
        Set(ByVal Value As String)
            m_TableWidthText = Value
        End Set
    End Property

    Public Property TablePosition() As ePosition
        Get
            Return m_TablePosition
        End Get
        Set(ByVal Value As ePosition)
            m_TablePosition = Value
        End Set
    End Property

    Public Property TableFont() As System.Drawing.Font
        Get
            Return m_TableFont
        End Get
        Set(ByVal Value As System.Drawing.Font)
            m_TableFont = Value
        End Set
    End Property

    Public Property TableBackColor() As System.Drawing.Color
        Get
            Return m_TableBackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_TableBackColor = Value
        End Set
    End Property

    Public Property TableForeColor() As System.Drawing.Color
        Get
            Return m_TableForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_TableForeColor = Value
        End Set
    End Property

    Public Property TableBorderColor() As System.Drawing.Color
        Get
            Return m_TableBorderColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_TableBorderColor = Value
        End Set
    End Property

    Public Property TableIndex() As Integer
        Get
            Return m_TableIndex
        End Get
        Set(ByVal Value As Integer)
            m_TableIndex = Value
        End Set
    End Property

    Public Property SearchKey() As String
        Get
            Return m_SearchKey
        End Get
        Set(ByVal Value As String)
            m_SearchKey = Value
        End Set
    End Property

    Public Property SearchTableCommand() As String
        Get
            Return m_SearchTableCommand
        End Get
        Set(ByVal Value As String)
            m_SearchTableCommand = Value
        End Set
    End Property

    Public Property SearchGridCommand() As String
        Get
            Return m_SearchGridCommand
        End Get
        Set(ByVal Value As String)
            m_SearchGridCommand = Value
        End Set
    End Property

    Public Property SearchPictureIndex() As Integer
        Get
            Return m_SearchPictureIndex
        End Get
        Set(ByVal Value As Integer)
            m_SearchPictureIndex = Value
        End Set
    End Property

    Public Property GridSearch() As Boolean
        Get
            Return m_GridSearch
        End Get
        Set(ByVal Value As Boolean)
            m_GridSearch = Value
        End Set
    End Property

    Public Property GridTableName() As String
        Get
            Return m_GridTableName
        End Get
        Set(ByVal Value As String)
            m_GridTableName = Value
        End Set
    End Property

    Public Property GridRowDelete() As Boolean
        Get
            Return m_GridRowDelete
        End Get
        Set(ByVal Value As Boolean)
            m_GridRowDelete = Value
        End Set
    End Property

    Public Property GridBind() As String
        Get
            Return m_GridBind
        End Get
        Set(ByVal Value As String)
            m_GridBind = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading this never returns Nothing: a missing container and binding source are created
    ''' first.
    ''' </summary>
    Public Property GridBindingSource() As System.Windows.Forms.BindingSource
        Get
            ' The container must exist before the BindingSource so that the new source can be
            ' constructed with it and registered in it.
            If m_GridComponents Is Nothing Then _
            m_GridComponents = New System.ComponentModel.Container
            ' On later reads the existing source is returned unchanged, so every caller gets the
            ' same instance.
            If m_GridBindingSource Is Nothing Then _
            m_GridBindingSource = New System.Windows.Forms.BindingSource(m_GridComponents)
            Return m_GridBindingSource
        End Get
        Set(ByVal Value As System.Windows.Forms.BindingSource)
            ' The setter makes sure the container exists, so a later read that needs a fresh
            ' source can register it there.
            If m_GridComponents Is Nothing Then _
            m_GridComponents = New System.ComponentModel.Container
            ' If no source exists yet, one is built here even though the next line replaces it
            ' with Value.
            If m_GridBindingSource Is Nothing Then _
            m_GridBindingSource = New System.Windows.Forms.BindingSource(m_GridComponents)
            ' After this the field holds exactly Value. If Value is Nothing, the next read builds
            ' a new BindingSource in the container.
            m_GridBindingSource = Value
        End Set
    End Property

    Public Property HeaderBackColor() As System.Drawing.Color
        Get
            Return m_HeaderBackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_HeaderBackColor = Value
        End Set
    End Property

    Public Property HeaderForeColor() As System.Drawing.Color
        Get
            Return m_HeaderForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_HeaderForeColor = Value
        End Set
    End Property

    Public Property SelectBackColor() As System.Drawing.Color
        Get
            Return m_SelectBackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_SelectBackColor = Value
        End Set
    End Property

    Public Property SelectForeColor() As System.Drawing.Color
        Get
            Return m_SelectForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_SelectForeColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Default property, so a caller can write control("ColumnName") to get a column by its name.
    ''' </summary>
    Default Public ReadOnly Property GridColumn(ByVal Name As String) As GoControlGridColumnCE
        Get
            ' Creating an empty collection here does not make an unknown name succeed; the lookup
            ' below still fails for it.
            If m_GridColumns Is Nothing Then
                m_GridColumns = New Collection
            End If
            ' Looks the column up by the key given to GridColumnAdd, which is the column's Name at
            ' the time it was added. A name that was never added raises an error from the
            ' Collection.
            Return CType(m_GridColumns(Name), GoControlGridColumnCE)
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 before any column is added, creating the empty collection as a side effect.
    ''' </summary>
    Public ReadOnly Property GridColumnsCount() As Integer
        Get
            If m_GridColumns Is Nothing Then
                m_GridColumns = New Collection
            End If
            Return m_GridColumns.Count
        End Get
    End Property

    ''' <summary>
    ''' Adds a column at the end of the collection and records its 1-based position in the column's
    ''' own Index.
    ''' </summary>
    Public Sub GridColumnAdd(ByVal Value As GoControlGridColumnCE)
        ' Lazy creation here means columns can be added without any earlier setup call.
        If m_GridColumns Is Nothing Then
            m_GridColumns = New Collection
        End If
        ' Value must not be Nothing, since Value.Name is read. A second column with the same Name
        ' raises an error because Collection keys must be unique.
        m_GridColumns.Add(Value, Value.Name)
        ' The item just added is always at position Count, so the third column added gets Index 3.
        ' There is no removal here, so stored indexes remain equal to positions.
        CType(m_GridColumns.Item(m_GridColumns.Count()), GoControlGridColumnCE).Index = m_GridColumns.Count()
    End Sub

    ''' <summary>
    ''' Index is 1-based as in any Visual Basic Collection. 0 or a value above GridColumnsCount
    ''' raises an error.
    ''' </summary>
    Public ReadOnly Property GridColumnItem(ByVal Index As Integer) As GoControlGridColumnCE
        Get
            If m_GridColumns Is Nothing Then
                m_GridColumns = New Collection
            End If
            Return CType(m_GridColumns(Index), GoControlGridColumnCE)
        End Get
    End Property

    ''' <summary>
    ''' Returns the Index stored on the column, which GridColumnAdd set to its position. Unlike the
    ''' other grid members, this does not create the collection.
    ''' </summary>
    Public ReadOnly Property GridColumnIndex(ByVal Name As String) As Integer
        Get
            ' Requires at least one earlier grid-column access, because m_GridColumns is used
            ' without a Nothing check. An unknown Name raises an error as in GridColumn.
            Return CType(m_GridColumns.Item(Name), GoControlGridColumnCE).Index
        End Get
    End Property

    ''' <summary>
    ''' Stores any object without checking its type. Readers have to cast it back to the type they
    ''' expect.
    ''' </summary>
    Public Property Container() As Object
        Get
            Return m_Container
        End Get
        Set(ByVal Value As Object)
            m_Container = Value
        End Set
    End Property
	#END REGION
End Class
