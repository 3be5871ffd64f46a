Imports System.Runtime.InteropServices

<ComClass(GoInterior.ClassId, GoInterior.InterfaceId, GoInterior.EventsId)> _
Public Class GoInterior

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "94212e33-a632-4cbd-b6f2-7329b7fbe352"
    Public Const InterfaceId As String = "706184fb-827a-47df-948b-daf8d34f8960"
    Public Const EventsId As String = "13928b09-7d84-44d5-acf8-aba5928d26b1"
#End Region

    ''' <summary>
    ''' -1 means no fill and maps to fill id 0. Any other value becomes a solid fill, read as red +
    ''' green*256 + blue*65536.
    ''' </summary>
    Private m_Color As Integer = -1

    Public Property Color As Integer
        Get
            Return m_Color
        End Get
        Set(value As Integer)
            m_Color = value
        End Set
    End Property

End Class
