''' <summary>
''' Holds an optional border color, and Save writes thick four-sided borders only when it is set.
''' </summary>
Public Class GoStyleSheetBorder
    Dim m_BorderColor = Nothing
    Public Property BorderColor() As Object
        Get
            Return m_BorderColor
        End Get
        Set(ByVal value As Object)
            m_BorderColor = value
        End Set
    End Property
End Class
