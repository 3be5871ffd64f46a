''' <summary>
''' Holds the layout description of one page of controls: its size and caption, where it sits among
''' pages and tab pages, the range of control indices it covers, per-column position and width
''' settings, and a set of key functions. Each column setting is stored twice, as an Integer array
''' and a String array with the same bounds. Only the text setters grow these arrays, so a column
''' index must get its text before its Integer is read or written. Key functions live in a Visual
''' Basic Collection keyed by their Name, so they can be found by 1-based position or by that name.
''' </summary>
Public Class GoControlPageCE

  Private m_Name As String = ""
  Private m_Height As Integer = 0
  Private m_Width As Integer = 0
  Private m_Text As String = ""
  Private m_PageIndex As Integer = 0
  Private m_TabControlIndex As Integer = -1
  Private m_TabPageIndex As Integer = -1
  Private m_ControlStartIndex As Integer = 0
  Private m_ControlEndIndex As Integer = 0
  Private m_SearchKey As String = ""
  ''' <summary>
  ''' Each Integer array is resized only together with its matching text array further down, so the
  ''' two arrays of a pair always have equal upper bounds.
  ''' </summary>
  Private m_ColumnLeft() As Integer
  Private m_ColumnLeftText() As String
  Private m_ColumnWidth() As Integer
  Private m_ColumnWidthText() As String
  Private m_ColumnLabelWidth() As Integer
  Private m_ColumnLabelWidthText() As String
  ''' <summary>
  ''' Keys are the key functions' names; Collection key matching ignores case, and positions start
  ''' at 1.
  ''' </summary>
  Private m_KeyFunction As New Collection

  Public Property Name() As String
    Get
      Return m_Name
    End Get
    Set(ByVal Value As String)
      m_Name = Value
    End Set
  End Property

  Public Property Height() As Integer
    Get
      Return m_Height
    End Get
    Set(ByVal Value As Integer)
      m_Height = Value
    End Set
  End Property

  Public Property Width() As Integer
    Get
      Return m_Width
    End Get
    Set(ByVal Value As Integer)
      m_Width = Value
    End Set
  End Property

  Public Property Text() As String
    Get
      Return m_Text
    End Get
    Set(ByVal Value As String)
      m_Text = Value
    End Set
  End Property

  Public Property PageIndex() As Integer
    Get
      Return m_PageIndex
    End Get
    Set(ByVal Value As Integer)
      m_PageIndex = Value
    End Set
  End Property

  Public Property TabControlIndex() As Integer
    Get
      Return m_TabControlIndex
    End Get
    Set(ByVal Value As Integer)
      m_TabControlIndex = Value
    End Set
  End Property

  Public Property TabPageIndex() As Integer
    Get
      Return m_TabPageIndex
    End Get
    Set(ByVal Value As Integer)
      m_TabPageIndex = Value
    End Set
  End Property

  Public Property ControlStartIndex() As Integer
    Get
      Return m_ControlStartIndex
    End Get
    Set(ByVal Value As Integer)
      m_ControlStartIndex = Value
    End Set
  End Property

  Public Property ControlEndIndex() As Integer
    Get
      Return m_ControlEndIndex
    End Get
    Set(ByVal Value As Integer)
      m_ControlEndIndex = Value
    End Set
  End Property

  Public Property SearchKey() As String
    Get
      Return m_SearchKey
    End Get
    Set(ByVal value As String)
      m_SearchKey = value
    End Set
  End Property

  ''' <summary>
  ''' Default property, so page(i) reads or writes ColumnLeft(i). It never resizes: the index must
  ''' already exist through ColumnLeftText, otherwise the array is Nothing or too short and the
  ''' access throws.
  ''' </summary>
  Default Public Property ColumnLeft(ByVal ColumnIndex As Integer) As Integer
    Get
      Return m_ColumnLeft(ColumnIndex)
    End Get
    Set(ByVal Value As Integer)
      m_ColumnLeft(ColumnIndex) = Value
    End Set
  End Property

  Public Property ColumnLeftText(ByVal ColumnIndex As Integer) As String
    Get
      Return m_ColumnLeftText(ColumnIndex)
    End Get
    Set(ByVal Value As String)
      ' The first write creates both arrays with ColumnIndex + 1 slots. For example, setting index
      ' 3 first gives indices 0 to 3, with Integer slots at 0 and the other text slots Nothing.
      If m_ColumnLeftText Is Nothing Then
        ReDim m_ColumnLeft(ColumnIndex)
        ReDim m_ColumnLeftText(ColumnIndex)
      Else
        ' A larger index grows both arrays together and keeps earlier values. An equal or smaller
        ' index just overwrites its slot.
        If ColumnIndex > m_ColumnLeftText.GetUpperBound(0) Then
          ReDim Preserve m_ColumnLeft(ColumnIndex)
          ReDim Preserve m_ColumnLeftText(ColumnIndex)
        End If
      End If
      m_ColumnLeftText(ColumnIndex) = Value
    End Set
  End Property

  Public ReadOnly Property ColumnLeftTextCount() As Integer
    Get
      If m_ColumnLeftText Is Nothing Then
        Return 0
      End If
      ' Returns the highest allocated index, not the number of slots. After texts at 0 to 3 it
      ' gives 3, and it gives 0 both when no arrays exist and when only index 0 does.
      Return m_ColumnLeftText.GetUpperBound(0)
    End Get
  End Property

  ''' <summary>
  ''' Same rule as ColumnLeft: the index must first be created through ColumnWidthText.
  ''' </summary>
  Public Property ColumnWidth(ByVal ColumnIndex As Integer) As Integer
    Get
      Return m_ColumnWidth(ColumnIndex)
    End Get
    Set(ByVal Value As Integer)
      m_ColumnWidth(ColumnIndex) = Value
    End Set
  End Property

  Public Property ColumnWidthText(ByVal ColumnIndex As Integer) As String
    Get
      Return m_ColumnWidthText(ColumnIndex)
    End Get
    Set(ByVal Value As String)
      ' Grows the width pair exactly the way ColumnLeftText grows the left pair.
      If m_ColumnWidthText Is Nothing Then
        ReDim m_ColumnWidth(ColumnIndex)
        ReDim m_ColumnWidthText(ColumnIndex)
      Else
        If ColumnIndex > m_ColumnWidthText.GetUpperBound(0) Then
          ReDim Preserve m_ColumnWidth(ColumnIndex)
          ReDim Preserve m_ColumnWidthText(ColumnIndex)
        End If
      End If
      m_ColumnWidthText(ColumnIndex) = Value
    End Set
  End Property

  Public ReadOnly Property ColumnWidthTextCount() As Integer
    Get
      If m_ColumnWidthText Is Nothing Then
        Return 0
      End If
      ' Highest index, as in ColumnLeftTextCount.
      Return m_ColumnWidthText.GetUpperBound(0)
    End Get
  End Property

  ''' <summary>
  ''' Same rule again: write ColumnLabelWidthText for this index first.
  ''' </summary>
  Public Property ColumnLabelWidth(ByVal ColumnIndex As Integer) As Integer
    Get
      Return m_ColumnLabelWidth(ColumnIndex)
    End Get
    Set(ByVal Value As Integer)
      m_ColumnLabelWidth(ColumnIndex) = Value
    End Set
  End Property

  Public Property ColumnLabelWidthText(ByVal ColumnIndex As Integer) As String
    Get
      Return m_ColumnLabelWidthText(ColumnIndex)
    End Get
    Set(ByVal Value As String)
      ' Grows the label-width pair the same way as the other text setters.
      If m_ColumnLabelWidthText Is Nothing Then
        ReDim m_ColumnLabelWidth(ColumnIndex)
        ReDim m_ColumnLabelWidthText(ColumnIndex)
      Else
        If ColumnIndex > m_ColumnLabelWidthText.GetUpperBound(0) Then
          ReDim Preserve m_ColumnLabelWidth(ColumnIndex)
          ReDim Preserve m_ColumnLabelWidthText(ColumnIndex)
        End If
      End If
      m_ColumnLabelWidthText(ColumnIndex) = Value
    End Set
  End Property

  Public ReadOnly Property ColumnLabelWidthTextCount() As Integer
    Get
      If m_ColumnLabelWidthText Is Nothing Then
        Return 0
      End If
      Return m_ColumnLabelWidthText.GetUpperBound(0)
    End Get
  End Property

  Public Sub KeyFunctionAdd(ByVal Value As GoControlPageKeyFunctionCE)

    ' Adding a function whose Name matches an existing key, ignoring case, makes Collection.Add
    ' throw an ArgumentException.
    m_KeyFunction.Add(Value, Value.Name)

  End Sub

  Public ReadOnly Property KeyFunctionItem(ByVal Index As Integer) As GoControlPageKeyFunctionCE
    Get
      ' Index is 1-based as in any Visual Basic Collection, so 0 or a value above KeyFunctionCount
      ' throws.
      Return CType(m_KeyFunction.Item(Index), GoControlPageKeyFunctionCE)
    End Get
  End Property

  Public Property KeyFunctionControlIndex(ByVal Name As String) As Integer
    Get
      ' Looks the function up by its name; a name that was never added throws.
      Return CType(m_KeyFunction.Item(Name), GoControlPageKeyFunctionCE).ControlIndex
    End Get
    Set(ByVal Value As Integer)
      ' Changes the stored object itself, so KeyFunctionItem also returns the new ControlIndex.
      CType(m_KeyFunction.Item(Name), GoControlPageKeyFunctionCE).ControlIndex = Value
    End Set
  End Property

  Public ReadOnly Property KeyFunctionCount() As Integer
    Get
      Return m_KeyFunction.Count
    End Get
  End Property

End Class
