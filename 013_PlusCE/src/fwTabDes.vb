''' <summary>
''' Lets the user pick an entry from a search grid limited by the TpTab value and returns one of its
''' fields. LoadForm must run before the setters, which write into GM. SearchRefresh refreshes the
''' grid for the search key only when SearchDirect is True. When GM reports a selected row, the
''' ReturnField value is copied into ReturnValue and Cancel turns False. Grid binding goes to
''' GoPlusCe.
''' </summary>
Public Class fwTabDes

    Private m_SearchDirect As Boolean
    Private m_ReturnField As String
    Private m_ReturnValue As Object
    ''' <summary>
    ''' LoadForm sets this True and GM_RowSelected alone sets it False, so the caller can tell a
    ''' closed form from a choice.
    ''' </summary>
    Private m_Cancel As Boolean

    Private m_PlusCe As GoPlusCe

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub LoadForm(ByRef PlusCE As GoPlusCe)
        m_PlusCe = PlusCE
        m_PlusCe.InitializeForm(Me)
        m_PlusCe.InitializeGoMask(Me, GM)
        GM.InitializeControls()
        m_Cancel = True
    End Sub

    Public WriteOnly Property SearchKey() As String
        Set(ByVal Value As String)
            GM.SearchKeyPage() = Value
        End Set
    End Property

    Public WriteOnly Property SearchDirect() As String
        Set(ByVal Value As String)
            ' The String argument is converted to Boolean on assignment.
            m_SearchDirect = Value
        End Set
    End Property

    Public WriteOnly Property SearchValue() As String
        Set(ByVal Value As String)
            ' Must follow SearchKey. For example, SearchKey "TpTab" followed by SearchValue "X"
            ' writes GM.Value("TpTab").
            GM.Value(GM.SearchKeyPage()) = Value
        End Set
    End Property

    Public WriteOnly Property TpTab() As String
        Set(ByVal Value As String)
            GM.Value("TpTab") = Value
        End Set
    End Property

    Public WriteOnly Property ReturnField() As String
        Set(ByVal Value As String)
            m_ReturnField = Value
        End Set
    End Property

    Public ReadOnly Property ReturnValue() As Object
        Get
            Return m_ReturnValue
        End Get
    End Property

    Public ReadOnly Property Cancel() As Boolean
        Get
            Return m_Cancel
        End Get
    End Property

    ''' <summary>
    ''' Refreshes only when SearchDirect was set True, using the current search key as the grid
    ''' name.
    ''' </summary>
    Public Sub SearchRefresh()
        If m_SearchDirect Then
            GM.GridRefresh(GM.SearchKeyPage())
        End If
    End Sub

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    Private Sub GM_RowSelected(ByVal Name As String, ByRef Sender As System.Windows.Forms.DataGrid, ByRef Cancel As Boolean) Handles GM.RowSelected
        m_Cancel = False
        ' Reads the ReturnField value from grid Name. Each new selection replaces the previous
        ' one.
        m_ReturnValue = GM.Value(Name, , , m_ReturnField)
    End Sub

    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As System.Windows.Forms.BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)
    End Sub
End Class
