''' <summary>
''' Describes one report column: its title, width text, value kind, number formatting, source field
''' names, spreadsheet cell naming and formula, sum-row settings, and a current value. The
''' constructor fills most settings from its arguments. CellName, CellSumName1, CellSumName2 and
''' CellFormulaSumSheet always start empty and can only be filled later through their properties.
''' Value starts as Nothing. No property checks or converts what it is given, so related settings
''' can drift apart after construction.
''' </summary>
Public Class GoMailReportColumn
    Public Enum eVarType
        VarString
        VarNumeric
        VarDate
        VarTimeShort
        VarTimeLong
        VarWeek
        VarBool
    End Enum
    ''' <summary>
    ''' Width is kept as text exactly as passed and is never parsed here.
    ''' </summary>
    Private m_Name, m_Title, m_Width As String
    Private m_VarType As eVarType
    Private m_NumberDecimals As Integer
    Private m_NumberDecimalsText As String
    Private m_NumberGroup As Boolean
    Private m_EmptyIfNull As Boolean    ' torna una stringa vuota se il null
    Private m_FieldName, m_FieldNameExcel As String
    Private m_CellName, m_CellFormula As String
    Private m_CellSum As Boolean
    Private m_CellSumText As String
    Private m_CellSumTextSpan As Int16
    Private m_CellSumName1, m_CellSumName2 As String
    Private m_CellFormulaSumSheet As String
    ''' <summary>
    ''' Untyped holder; nothing ties its contents to VarType, and the constructor leaves it Nothing.
    ''' </summary>
    Private m_Value As Object

    Public Sub New(Name As String, Title As String, Width As String, Optional VarType As eVarType = eVarType.VarString, Optional NumberDecimals As String = "",
                   Optional NumberGroup As Boolean = False, Optional FieldName As String = "", Optional FieldNameExcel As String = "",
                   Optional EmptyIfNull As Boolean = False, Optional CellFormula As String = "",
                   Optional CellSum As Boolean = False, Optional CellSumText As String = "", Optional CellSumTextSpan As Short = 0)
        m_Name = Name
        m_Title = Title
        m_Width = Width
        m_VarType = VarType
        ' Start at zero so that empty or non-numeric decimal text gives 0 decimals, for example ""
        ' or "abc".
        m_NumberDecimals = 0
        ' The raw text is kept alongside the parsed count, so callers can still see what was
        ' originally passed.
        m_NumberDecimalsText = NumberDecimals
        m_NumberGroup = NumberGroup
        m_EmptyIfNull = EmptyIfNull
        ' Falls back to the column name when no field name is given, for example Name "Qty" with
        ' FieldName "" gives "Qty". IIf returns Object, so the result is converted back to String.
        m_FieldName = IIf(FieldName <> "", FieldName, Name)
        m_FieldNameExcel = FieldNameExcel
        m_CellFormula = CellFormula
        ' The cell name and sum-cell names are not constructor arguments and must be assigned
        ' afterwards.
        m_CellName = ""
        m_CellSum = CellSum
        m_CellSumText = CellSumText
        m_CellSumTextSpan = CellSumTextSpan
        m_CellSumName1 = ""
        m_CellSumName2 = ""
        m_CellFormulaSumSheet = ""
        ' Runs last, so it overrides the zero default only for numeric text, for example "2" gives
        ' 2. Convert.ToInt16 parses whole numbers only, so text that IsNumeric accepts must also
        ' be an integer within Int16 range.
        If IsNumeric(NumberDecimals) Then m_NumberDecimals = Convert.ToInt16(NumberDecimals)
    End Sub

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set
            m_Name = Value
        End Set
    End Property

    Public Property Title As String
        Get
            Return m_Title
        End Get
        Set
            m_Title = Value
        End Set
    End Property

    Public Property Width As String
        Get
            Return m_Width
        End Get
        Set
            m_Width = Value
        End Set
    End Property

    Public Property VarType As eVarType
        Get
            Return m_VarType
        End Get
        Set
            m_VarType = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not update NumberDecimalsText, and setting that text does not re-parse
    ''' this count, so the two can disagree.
    ''' </summary>
    Public Property NumberDecimals As Integer
        Get
            Return m_NumberDecimals
        End Get
        Set
            m_NumberDecimals = Value
        End Set
    End Property

    Public Property NumberDecimalsText As String
        Get
            Return m_NumberDecimalsText
        End Get
        Set
            m_NumberDecimalsText = Value
        End Set
    End Property

    Public Property NumberGroup As Boolean
        Get
            Return m_NumberGroup
        End Get
        Set
            m_NumberGroup = Value
        End Set
    End Property

    Public Property EmptyIfNull As Boolean
        Get
            Return m_EmptyIfNull
        End Get
        Set
            m_EmptyIfNull = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the constructor, this setter applies no fallback to Name, so an empty value stays
    ''' empty.
    ''' </summary>
    Public Property FieldName As String
        Get
            Return m_FieldName
        End Get
        Set
            m_FieldName = Value
        End Set
    End Property

    Public Property FieldNameExcel As String
        Get
            Return m_FieldNameExcel
        End Get
        Set
            m_FieldNameExcel = Value
        End Set
    End Property
    Public Property CellName As String
        Get
            Return m_CellName
        End Get
        Set
            m_CellName = Value
        End Set
    End Property

    Public Property CellFormula As String
        Get
            Return m_CellFormula
        End Get
        Set
            m_CellFormula = Value
        End Set
    End Property

    Public Property CellSum As Boolean
        Get
            Return m_CellSum
        End Get
        Set
            m_CellSum = Value
        End Set
    End Property

    Public Property CellSumText As String
        Get
            Return m_CellSumText
        End Get
        Set
            m_CellSumText = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in an Int16 field, so values are limited to the Short range.
    ''' </summary>
    Public Property CellSumTextSpan As Short
        Get
            Return m_CellSumTextSpan
        End Get
        Set
            m_CellSumTextSpan = Value
        End Set
    End Property

    Public Property CellSumName1 As String
        Get
            Return m_CellSumName1
        End Get
        Set
            m_CellSumName1 = Value
        End Set
    End Property

    Public Property CellSumName2 As String
        Get
            Return m_CellSumName2
        End Get
        Set
            m_CellSumName2 = Value
        End Set
    End Property

    Public Property CellFormulaSumSheet As String
        Get
            Return m_CellFormulaSumSheet
        End Get
        Set
            m_CellFormulaSumSheet = Value
        End Set
    End Property

    Public Property Value As Object
        Get
            Return m_Value
        End Get
        Set
            m_Value = Value
        End Set
    End Property

End Class
