' A lookup form that, besides the usual single return value, records two extra fields from the
' selected row. LoadForm stores the GoPlusCe instance and prepares the form and GM; the caller
' then sets the search key, the direct flag, the search value and the filter fields. On
' RowSelected the form copies AnnoCommessa, JSeqCommessa and the ReturnField value into private
' fields and clears Cancel. The caller reads these back once the form closes. Grid-bind and
' search-grid requests from GM are forwarded to the stored GoPlusCe.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports GoMaskCE

Public Class fwCommes
    Private m_SearchDirect As Boolean
    Private m_ReturnField As String
    Private m_ReturnValue As Object
    Private m_Cancel As Boolean
    Private m_AnnoCommessa As Short
    Private m_JSeqCommessa As String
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

        ' Starting True means closing the form before any row is selected reads as cancelled.
        m_Cancel = True
    End Sub
    Public WriteOnly Property SearchKey() As String
        Set(ByVal Value As String)
            Me.GM.SearchKeyPage = Value
        End Set
    End Property
    Public WriteOnly Property SearchDirect() As String
        Set(ByVal Value As String)
            ' Uses VB string-to-Boolean conversion: "True"/"False" or a number. Other text throws
            ' InvalidCastException.
            Me.m_SearchDirect = CType(Value, Boolean)
        End Set
    End Property
    Public WriteOnly Property SearchValue() As String
        Set(ByVal Value As String)
            ' Writes to the field named by the current SearchKeyPage(""), so SearchKey has to be
            ' assigned first.
            Me.GM.Value(Me.GM.SearchKeyPage("")) = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter and getter do not match. Set writes a filter into GM's AnnoCommessa field, while
    ''' Get returns the year captured at the last row selection, which is 0 if no row was selected.
    ''' Setting this property does not change what Get returns.
    ''' </summary>
    Public Property AnnoCommessa() As Short
        Get
            Return Me.m_AnnoCommessa
        End Get
        Set(ByVal Value As Short)
            Me.GM.Value("AnnoCommessa") = Value
        End Set
    End Property
    ''' <summary>
    ''' Like AnnoCommessa, Set filters through GM and Get returns the value captured by
    ''' GM_RowSelected, which is Nothing before any selection.
    ''' </summary>
    Public Property JSeqCommessa() As String
        Get
            Return Me.m_JSeqCommessa
        End Get
        Set(ByVal Value As String)
            Me.GM.Value("JSeqCommessa") = Value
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
            Me.GM.GridRefresh(Me.GM.SearchKeyPage(""))
        End If
    End Sub
    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    Private Sub GM_RowSelected(ByVal Name As String, ByRef Sender As DataGrid, ByRef Cancel As Boolean) Handles GM.RowSelected
        m_Cancel = False
        ' The Object returned here is converted implicitly to Short. A value that cannot be
        ' converted throws InvalidCastException inside the event handler.
        m_AnnoCommessa = Me.GM.Value(Name, , , "AnnoCommessa")
        m_JSeqCommessa = Me.GM.Value(Name, , , "JSeqCommessa")

        ' The two extra fields are captured before ReturnValue, but all three come from the same
        ' event Name.
        m_ReturnValue = Me.GM.Value(Name, , , Me.m_ReturnField)
    End Sub
    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        Me.m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)
    End Sub
    Private Sub GM_SearchGrid(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean) Handles GM.SearchGrid
        ' The ByRef parameters are passed on unchanged. Any results reach GM only if SearchGrid
        ' also takes them by reference. Like GM_GridBind, this handler needs LoadForm to have set
        ' m_PlusCe.
        Me.m_PlusCe.SearchGrid(TableName, SearchKey, SearchDirect, ReturnField, Value, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, Cancel)
    End Sub
End Class
