''' <summary>
''' Lets the user pick a row from a search grid and returns one of its fields. The caller runs
''' LoadForm, then sets TpConto, JConto and DRecapito in GM along with SearchKey, SearchValue and
''' ReturnField. SearchRefresh refreshes the grid only when SearchDirect is True. When GM reports a
''' selected row, the ReturnField value is copied into ReturnValue and Cancel is cleared. Grid
''' binding is passed to the shared GoPlusCe object.
''' </summary>
Public Class fwRecapi

    Private m_SearchDirect As Boolean
    Private m_ReturnField As String
    Private m_ReturnValue As Object
    ''' <summary>
    ''' Stays True from LoadForm until a row is selected, so closing without a choice reports Cancel
    ''' = True.
    ''' </summary>
    Private m_Cancel As Boolean

    Private m_PlusCe As GoPlusCe

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Must run before any setter that writes into GM, since those writes need the initialized
    ''' controls.
    ''' </summary>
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

    ''' <summary>
    ''' Assigning a String to the Boolean field converts it, so only "True" or "False" should be
    ''' passed.
    ''' </summary>
    Public WriteOnly Property SearchDirect() As String
        Set(ByVal Value As String)
            m_SearchDirect = Value
        End Set
    End Property

    Public WriteOnly Property SearchValue() As String
        Set(ByVal Value As String)
            ' The target is the current search key, so this must follow SearchKey. For example,
            ' SearchKey "DRecapito" followed by SearchValue "3" sets GM.Value("DRecapito").
            GM.Value(GM.SearchKeyPage()) = Value
        End Set
    End Property

    Public WriteOnly Property TpConto() As String
        Set(ByVal Value As String)
            GM.Value("TpConto") = Value
        End Set
    End Property

    Public WriteOnly Property JConto() As Integer
        Set(ByVal Value As Integer)
            GM.Value("JConto") = Value
        End Set
    End Property

    Public WriteOnly Property DRecapito() As Integer
        Set(ByVal Value As Integer)
            GM.Value("DRecapito") = Value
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
    ''' With SearchDirect False nothing is refreshed, and the grid stays as GM left it.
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
        ' With ReturnField "JConto", ReturnValue becomes the JConto value read from grid Name. A
        ' later selection overwrites it.
        m_ReturnValue = GM.Value(Name, , , m_ReturnField)
    End Sub

    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As System.Windows.Forms.BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)
    End Sub
End Class
