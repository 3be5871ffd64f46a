Imports System.Runtime.InteropServices

<ComClass(GoCell.ClassId, GoCell.InterfaceId, GoCell.EventsId)> _
Public Class GoCell

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "75841fa6-5c46-4f7a-a670-2679fe617ea9"
    Public Const InterfaceId As String = "8a87d978-147f-46af-af1b-201e39f70463"
    Public Const EventsId As String = "21f3d858-01df-40a4-b5ff-8945a2345565"
#End Region

    Private m_Value As Object = Nothing
    ''' <summary>
    ''' Starts with no name and size 0, the default font GoStyleSheet maps to font id 0.
    ''' </summary>
    Private m_Font As New GoFont With {.Name = "", .Size = 0}
    Private m_Interior As New GoInterior
    Private m_NumberFormat As String = ""
    ''' <summary>
    ''' Excel's XlHAlign constants; starts as xlHAlignLeft, like the default cell format.
    ''' </summary>
    Private m_HorizontalAlignment As Integer = -4131

    Public Property Value As Object
        Get
            Return m_Value
        End Get
        Set(value As Object)
            m_Value = value
        End Set
    End Property

    Public ReadOnly Property Font As GoFont
        Get
            Return m_Font
        End Get
    End Property

    Public ReadOnly Property Interior As GoInterior
        Get
            Return m_Interior
        End Get
    End Property

    Public Property NumberFormat As String
        Get
            Return m_NumberFormat
        End Get
        Set(value As String)
            m_NumberFormat = value
        End Set
    End Property

    Public Property HorizontalAlignment As Integer
        Get
            Return m_HorizontalAlignment
        End Get
        Set(value As Integer)
            m_HorizontalAlignment = value
        End Set
    End Property

End Class
