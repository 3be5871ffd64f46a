' A lookup form whose search value is checked against the active search key before it is written
' into GM. The caller runs LoadForm with a GoPlusCe instance, sets SearchKey, SearchDirect,
' SearchValue, TpConto, TpForni and ReturnField, and calls SearchRefresh to rerun the grid when
' direct search is on. GM's grid-bind requests go to GoPlusCe.SearchGridBind. A RowSelected event
' clears the cancel flag and stores the field named by ReturnField for the caller.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports GoMaskCE

Public Class fwCliFor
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

        ' Cancel stays True unless GM_RowSelected runs before the form closes.
        m_Cancel = True
    End Sub
    Public WriteOnly Property SearchKey() As String
        Set(ByVal Value As String)
            Me.GM.SearchKeyPage = Value
        End Set
    End Property
    Public WriteOnly Property SearchDirect() As String
        Set(ByVal Value As String)
            ' Accepts "True"/"False" or numeric text ("0" gives False). Other text throws
            ' InvalidCastException.
            Me.m_SearchDirect = CType(Value, Boolean)
        End Set
    End Property
    Public WriteOnly Property SearchValue() As String
        Set(ByVal Value As String)
            ' The key is read now, so SearchKey must already be set. Only the JConto and RagSoc
            ' keys are handled; under any other key the value is silently dropped.
            Select Case Me.GM.SearchKeyPage("")
                ' JConto always receives something numeric. Nothing, or text that IsNumericExt
                ' rejects, becomes 0, so for example Nothing stores 0.
                Case "JConto"
                    If Value Is Nothing Then
                        Me.GM.Value(Me.GM.SearchKeyPage("")) = 0
                    ElseIf GM.IsNumericExt(Value) Then
                        Me.GM.Value(Me.GM.SearchKeyPage("")) = Value
                    Else
                        Me.GM.Value(Me.GM.SearchKeyPage("")) = 0
                    End If
                ' RagSoc is the reverse case: only text that IsNumericExt rejects is kept.
                ' Nothing, or text it accepts, becomes "", so for example Nothing stores an empty
                ' string.
                Case "RagSoc"
                    If Value Is Nothing Then
                        Me.GM.Value(Me.GM.SearchKeyPage("")) = ""
                    ElseIf GM.IsNumericExt(Value) Then
                        Me.GM.Value(Me.GM.SearchKeyPage("")) = ""
                    Else
                        Me.GM.Value(Me.GM.SearchKeyPage("")) = Value
                    End If
            End Select
        End Set
    End Property
    Public WriteOnly Property TpConto() As String
        Set(ByVal Value As String)
            Me.GM.Value("TpConto") = Value
        End Set
    End Property
    Public WriteOnly Property TpForni() As String
        Set(ByVal Value As String)
            Me.GM.Value("TpForni") = Value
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
            ' Does nothing unless SearchDirect was set to a true value.
            Me.GM.GridRefresh(Me.GM.SearchKeyPage(""))
        End If
    End Sub

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    Private Sub GM_RowSelected(ByVal Name As String, ByRef Sender As DataGrid, ByRef Cancel As Boolean) Handles GM.RowSelected
        m_Cancel = False
        ' Reads the m_ReturnField value via GM.Value using the event's Name. This is the only
        ' place that clears m_Cancel.
        m_ReturnValue = Me.GM.Value(Name, , , Me.m_ReturnField)
    End Sub
    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        ' Only TableName, KeyName, the nine values, the binding source and Cancel are forwarded.
        ' This relies on LoadForm having stored m_PlusCe.
        Me.m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)
    End Sub
End Class
