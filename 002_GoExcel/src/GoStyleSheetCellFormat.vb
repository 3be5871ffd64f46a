''' <summary>
''' Holds one cell format as a set of numeric references: font, fill and border ids, a number-format
''' id and a horizontal alignment value. Each is a plain get/set property over a private field.
''' Nothing is checked, so an id that points at no entry is kept as given. A new instance starts
''' with ids 0, number-format id -1 and alignment -4131.
''' </summary>
Public Class GoStyleSheetCellFormat

    Private m_FontId As Integer = 0
    Private m_FillId As Integer = 0
    Private m_BorderId As Integer = 0
    Private m_NumberFormatId As Integer = -1
    Private m_HorizontalAligment As Integer = -4131


    Public Property FontId As Integer
        Get
            Return m_FontId
        End Get
        Set(value As Integer)
            m_FontId = value
        End Set
    End Property

    Public Property FillId As Integer
        Get
            Return m_FillId
        End Get
        Set(value As Integer)
            m_FillId = value
        End Set
    End Property

    Public Property BorderId As Integer
        Get
            Return m_BorderId
        End Get
        Set(value As Integer)
            m_BorderId = value
        End Set
    End Property

    Public Property NumberFormatId As Integer
        Get
            Return m_NumberFormatId
        End Get
        Set(value As Integer)
            m_NumberFormatId = value
        End Set
    End Property

    Public Property HorizontalAligment As Integer
        Get
            Return m_HorizontalAligment
        End Get
        Set(value As Integer)
            m_HorizontalAligment = value
        End Set
    End Property

End Class
