''' <summary>
''' Describes one key function by a name, a key code string and a control index. Name and key code
''' are fixed by the constructor, while the control index stays writable so GoControlPageCE can
''' change it by name.
''' </summary>
Public Class GoControlPageKeyFunctionCE

  Private m_Name As String
  Private m_KeyCode As String
  Private m_ControlIndex As Integer

  Public Sub New(ByVal Name As String, ByVal KeyCode As String, ByVal ControlIndex As Integer)
    m_Name = Name
    m_KeyCode = KeyCode
    m_ControlIndex = ControlIndex
  End Sub

  Public ReadOnly Property Name() As String
    Get
      Return m_Name
    End Get
  End Property

  Public ReadOnly Property KeyCode() As String
    Get
      Return m_KeyCode
    End Get
  End Property

  Public Property ControlIndex() As Integer
    Get
      Return m_ControlIndex
    End Get
    Set(ByVal Value As Integer)
      m_ControlIndex = Value
    End Set
  End Property

End Class
