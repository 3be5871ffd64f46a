' Holds a cell's font settings as plain COM-visible properties with no validation. GoStyleSheet
' reads every property to find or add a matching stylesheet font.
Imports System.Runtime.InteropServices

<ComClass(GoFont.ClassId, GoFont.InterfaceId, GoFont.EventsId)> _
Public Class GoFont

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "e0444dc8-1c79-4851-9965-4f2a9fd07202"
    Public Const InterfaceId As String = "482da1e9-79b3-4dc4-8292-51372f643323"
    Public Const EventsId As String = "5ce11f01-455e-465d-80ad-35b50f364d19"
#End Region

    ''' <summary>
    ''' Defaults are Calibri and 11. GoStyleSheet.GetFontId treats a font as the default only when
    ''' the name is empty and the size is 0, so these defaults still produce a stylesheet font entry
    ''' of their own.
    ''' </summary>
    Private m_Name As String = "Calibri"
    Private m_Size As Double = 11.0
    Private m_Bold As Boolean = False
    Private m_Italic As Boolean = False
    Private m_Underline As Boolean = False
    ''' <summary>
    ''' -1 means no color, and GoStyleSheet then writes no color element. Any other value is read as
    ''' a packed integer with red in the low byte, then green, then blue.
    ''' </summary>
    Private m_Color As Integer = -1

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property

    Public Property Size As Double
        Get
            Return m_Size
        End Get
        Set(value As Double)
            m_Size = value
        End Set
    End Property

    Public Property Bold As Boolean
        Get
            Return m_Bold
        End Get
        Set(value As Boolean)
            m_Bold = value
        End Set
    End Property

    Public Property Italic As Boolean
        Get
            Return m_Italic
        End Get
        Set(value As Boolean)
            m_Italic = value
        End Set
    End Property

    Public Property Underline As Boolean
        Get
            Return m_Underline
        End Get
        Set(value As Boolean)
            m_Underline = value
        End Set
    End Property

    Public Property Color As Integer
        Get
            Return m_Color
        End Get
        Set(value As Integer)
            m_Color = value
        End Set
    End Property

End Class
