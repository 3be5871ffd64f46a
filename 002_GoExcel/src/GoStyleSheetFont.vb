''' <summary>
''' Holds one font's settings: name, size, bold, italic and underline flags, and a color. Each is a
''' get/set property over a private field and is stored as given, with no checks. An unset font has
''' an empty name, size 0 and all three flags False. The color is an untyped Object that stays
''' Nothing until set, so readers must allow for Nothing and for whatever type a caller stored.
''' </summary>
Public Class GoStyleSheetFont

    Private m_FontName As String = ""
    Private m_FontSize As Double = 0
    Private m_FontBold As Boolean = False
    Private m_FontItalic As Boolean = False
    Private m_FontUnderline As Boolean = False
    Private m_FontColor = Nothing

    Public Property FontName As String
        Get
            Return m_FontName
        End Get
        Set(value As String)
            m_FontName = value
        End Set
    End Property

    Public Property FontSize As Double
        Get
            Return m_FontSize
        End Get
        Set(value As Double)
            m_FontSize = value
        End Set
    End Property

    Public Property FontBold As Boolean
        Get
            Return m_FontBold
        End Get
        Set(value As Boolean)
            m_FontBold = value
        End Set
    End Property

    Public Property FontItalic As Boolean
        Get
            Return m_FontItalic
        End Get
        Set(value As Boolean)
            m_FontItalic = value
        End Set
    End Property

    Public Property FontUnderline As Boolean
        Get
            Return m_FontUnderline
        End Get
        Set(value As Boolean)
            m_FontUnderline = value
        End Set
    End Property

    Public Property FontColor()
        Get
            Return m_FontColor
        End Get
        Set(value)
            m_FontColor = value
        End Set
    End Property

End Class
