Imports System.Runtime.InteropServices
Imports System.ComponentModel

<ComClass(GoColumn.ClassId, GoColumn.InterfaceId, GoColumn.EventsId)> _
Public Class GoColumn

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "65673626-a641-4991-ba9a-cd55457b9483"
    Public Const InterfaceId As String = "7b151255-2a1b-4906-9255-d7d09ae51271"
    Public Const EventsId As String = "fff3d4e1-c039-4daf-bc57-844ef8dd30f5"
#End Region


    Private m_Id As String
    Private m_Name As String = ""
    Private m_AutoFit As Boolean = False


#Region "Properties"

    ''' <summary>
    ''' Starts as an empty string, not Nothing.
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Only sets the flag; nothing in this class clears it, so GetAutofit stays True after the
    ''' first call.
    ''' </summary>
    Public Sub Autofit()
        m_AutoFit = True
    End Sub

    ReadOnly Property GetAutofit As Boolean
        Get
            Return m_AutoFit
        End Get
    End Property
End Class
