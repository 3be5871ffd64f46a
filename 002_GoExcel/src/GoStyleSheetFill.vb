''' <summary>
''' Holds one fill's foreground color as an untyped Object, Nothing until set.
''' </summary>
Public Class GoStyleSheetFill

    Private m_ForegroundColor = Nothing

    Public Property ForegroundColor()
        Get
            Return m_ForegroundColor
        End Get
        Set(value)
            m_ForegroundColor = value
        End Set
    End Property

End Class
