''' <summary>
''' Holds a caption title and a column span count, stored exactly as passed without validation;
''' ColSpan is 0 when the caller omits it.
''' </summary>
Public Class GoMailReportColumnHeader
    Private m_Title As String
    Private m_ColSpan As Short

    Public Sub New(Title As String, Optional ColSpan As Short = 0)
        m_Title = Title
        m_ColSpan = ColSpan
    End Sub

    Public Property Title As String
        Get
            Return m_Title
        End Get
        Set
            m_Title = Value
        End Set
    End Property

    Public Property ColSpan As Short
        Get
            Return m_ColSpan
        End Get
        Set
            m_ColSpan = Value
        End Set
    End Property

End Class
