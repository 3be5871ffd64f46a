Option Explicit On
Option Strict On

''' <summary>
''' Settings for one column of a grid field. GoControlCE.GridColumnAdd stores the column under its
''' Name and sets its Index. Nothing else in this class is checked or derived.
''' </summary>
Public Class GoControlGridColumnCE
	#REGION "DECLARATIONS"
    ''' <summary>
    ''' Every field is written only by the constructor and by its own property setter, and no member
    ''' reads one field to work out another, so each value is exactly what a caller last assigned.
    ''' </summary>
    Private m_Name As String
    Private m_Index As Integer
    ''' <summary>
    ''' Each position and size is held twice, as an Integer and as a string (Top and TopText, and
    ''' likewise Left, Height and Width); the two are independent, so changing one leaves its
    ''' partner unchanged and possibly out of step.
    ''' </summary>
    Private m_Top As Integer
    Private m_TopText As String
    Private m_Left As Integer
    Private m_LeftText As String
    Private m_Height As Integer
    Private m_HeightText As String
    Private m_Width As Integer
    Private m_WidthText As String
    Private m_LabelText As String
    Private m_LabelWidth As Integer
    Private m_TextLeft As Integer
    Private m_DbField As String
    Private m_VarType As eVarType
    Private m_Position As ePosition
    Private m_Visible As Boolean
    Private m_TextMaxLength As Integer
    ''' <summary>
    ''' TextNumberDecimals and TextNumberDecimalsValue follow the same split: the string is never
    ''' parsed into the Integer, so a caller that sets one must also set the other to keep them
    ''' matching.
    ''' </summary>
    Private m_TextNumberDecimals As String
    Private m_TextNumberDecimalsValue As Integer
    Private m_TextNumberGroup As Boolean
    Private m_TextAlign As ePosition
    Private m_LabelIndex As Integer
	#END REGION
	#REGION "CONSTRUCTOR"
    ''' <summary>
    ''' Two defaults differ from the field class: Position starts at Top, and LabelIndex starts at 0
    ''' instead of -1.
    ''' </summary>
    Public Sub New()
        ' String fields start as empty strings rather than Nothing, so their getters return an
        ' empty string until a caller explicitly assigns Nothing.
        m_Name = ""
        m_Index = 0
        m_Top = 0
        m_TopText = ""
        m_Left = 0
        m_LeftText = ""
        m_Height = 0
        m_HeightText = ""
        m_Width = 0
        m_WidthText = ""
        m_LabelText = ""
        m_LabelWidth = 0
        m_TextLeft = 0
        m_DbField = ""
        ' A new column is therefore a visible string column with zero size, label width and max
        ' length; a caller wanting another type or a hidden column must set VarType or Visible
        ' after construction.
        m_VarType = eVarType.VarString
        m_Position = ePosition.Top
        m_Visible = True
        m_TextMaxLength = 0
        m_TextNumberDecimals = ""
        m_TextNumberDecimalsValue = 0
        m_TextNumberGroup = False
        ' This is the zero value of ePosition, the same as the field's TextAlign default.
        m_TextAlign = CType(0, ePosition)
        m_LabelIndex = 0
    End Sub
	#END REGION
	#REGION "PUBLIC"
    ''' <summary>
    ''' Name is the key under which GridColumnAdd stores the column. Changing it after the add does
    ''' not re-key the collection, so a lookup by the new name will not find this column.
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            ' The setter stores whatever it is given, including Nothing, with no check for an
            ' empty or duplicate name.
            m_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Index stays 0 until GridColumnAdd sets it to the column's 1-based position. A value of 0
    ''' therefore shows the column was never added that way.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    ''' <summary>
    ''' Top, like every Integer property here, accepts any value, including negatives, and applies
    ''' no range check.
    ''' </summary>
    Public Property Top() As Integer
        Get
            Return m_Top
        End Get
        Set(ByVal Value As Integer)
            m_Top = Value
        End Set
    End Property

    ''' <summary>
    ''' TopText is returned exactly as stored, and assigning it does not touch Top.
    ''' </summary>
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

    Public Property LabelText() As String
        Get
            Return m_LabelText
        End Get
        Set(ByVal Value As String)
            m_LabelText = Value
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

    Public Property TextLeft() As Integer
        Get
            Return m_TextLeft
        End Get
        Set(ByVal Value As Integer)
            m_TextLeft = Value
        End Set
    End Property

    Public Property DbField() As String
        Get
            Return m_DbField
        End Get
        Set(ByVal Value As String)
            m_DbField = Value
        End Set
    End Property

    ''' <summary>
    ''' VarType holds any eVarType value without checking it against the numeric text settings such
    ''' as TextNumberDecimals or TextNumberGroup.
    ''' </summary>
    Public Property VarType() As eVarType
        Get
            Return m_VarType
        End Get
        Set(ByVal Value As eVarType)
            m_VarType = Value
        End Set
    End Property

    ''' <summary>
    ''' Position and TextAlign share the ePosition type but are separate fields, so setting one
    ''' never changes the other.
    ''' </summary>
    Public Property Position() As ePosition
        Get
            Return m_Position
        End Get
        Set(ByVal Value As ePosition)
            m_Position = Value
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

    ''' <summary>
    ''' TextMaxLength is stored as given; this class gives 0 or negative values no special meaning.
    ''' </summary>
    Public Property TextMaxLength() As Integer
        Get
            Return m_TextMaxLength
        End Get
        Set(ByVal Value As Integer)
            m_TextMaxLength = Value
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

    ''' <summary>
    ''' TextNumberGroup defaults to False and is only a stored flag here; nothing in this class
    ''' applies grouping to any text.
    ''' </summary>
    Public Property TextNumberGroup() As Boolean
        Get
            Return m_TextNumberGroup
        End Get
        Set(ByVal Value As Boolean)
            m_TextNumberGroup = Value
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

    ''' <summary>
    ''' LabelIndex and Index are separate fields, so assigning either one leaves the other as it
    ''' was.
    ''' </summary>
    Public Property LabelIndex() As Integer
        Get
            Return m_LabelIndex
        End Get
        Set(ByVal Value As Integer)
            m_LabelIndex = Value
        End Set
    End Property
	#END REGION
End Class
