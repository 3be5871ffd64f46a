''' <summary>
''' Holds one number-format code string, empty until set, with no checking of its content.
''' </summary>
Public Class GoStyleSheetNumberFormat

    Private m_NumberFormat As String = ""

    Public Property NumberFormat As String
        Get
            Return m_NumberFormat
        End Get
        Set(value As String)
            m_NumberFormat = value
        End Set
    End Property

End Class
