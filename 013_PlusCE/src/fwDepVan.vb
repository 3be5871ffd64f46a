' A lookup form filtered by JDep. LoadForm must receive the GoPlusCe instance before the grid
' binds, because every bind request is forwarded to it. The caller sets the search key, the direct
' flag, the search value, JDep and the return field, then calls SearchRefresh. After a RowSelected
' event the caller reads ReturnValue, with Cancel False.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports GoMaskCE

Public Class fwDepVan
    Private m_SearchDirect As Boolean
    Private m_ReturnField As String
    Private m_ReturnValue As Object
    Private m_Cancel As Boolean
    Private m_PlusCe As GoPlusCe

    Public Sub New()

        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere qualsiasi codice di inizializzazione dopo la chiamata a InitializeComponent().

    End Sub

    Public Sub LoadForm(ByRef PlusCE As GoPlusCe)
        Me.m_PlusCe = PlusCE
        Me.m_PlusCe.InitializeForm(Me)
        Me.m_PlusCe.InitializeGoMask(Me, GM)
        Me.GM.InitializeControls()

        ' Cancel remains True unless a row is selected before the form closes.
        m_Cancel = True
    End Sub

    Public WriteOnly Property SearchKey() As String
        Set(ByVal Value As String)
            Me.GM.SearchKeyPage = Value
        End Set
    End Property
    Public WriteOnly Property SearchDirect() As String
        Set(ByVal Value As String)
            ' "True"/"False" or numeric text are accepted ("0" gives False). Other text throws
            ' InvalidCastException.
            Me.m_SearchDirect = CType(Value, Boolean)
        End Set
    End Property
    Public WriteOnly Property SearchValue() As String
        Set(ByVal Value As String)
            ' The field name is taken from SearchKeyPage("") during this assignment, so SearchKey
            ' must come first.
            Me.GM.Value(Me.GM.SearchKeyPage("")) = Value
        End Set
    End Property
    Public WriteOnly Property JDep() As String
        Set(ByVal Value As String)
            Me.GM.Value("JDep") = Value
        End Set
    End Property
    Public WriteOnly Property ReturnField() As String
        Set(ByVal Value As String)
            Me.m_ReturnField = Value
        End Set
    End Property
    Public ReadOnly Property ReturnValue() As Object
        Get
            Return m_ReturnValue
        End Get
    End Property
    Public ReadOnly Property Cancel() As Boolean
        Get
            Return Me.m_Cancel
        End Get
    End Property
    Public Sub SearchRefresh()
        If Me.m_SearchDirect Then
            ' Skipped entirely when SearchDirect is false, which is its default if SearchDirect is
            ' never set.
            Me.GM.GridRefresh(Me.GM.SearchKeyPage(""))
        End If
    End Sub

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    Private Sub GM_RowSelected(ByVal Name As String, ByRef Sender As DataGrid, ByRef Cancel As Boolean) Handles GM.RowSelected
        m_Cancel = False
        ' If ReturnField was never assigned, Nothing is passed as the field name.
        m_ReturnValue = Me.GM.Value(Name, , , Me.m_ReturnField)
    End Sub
    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        ' GridName and Name are dropped. m_PlusCe is Nothing until LoadForm runs.
        Me.m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)
    End Sub
End Class
