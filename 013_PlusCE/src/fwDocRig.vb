''' <summary>
''' Shows the rows of one document. LoadForm links the form to the shared GoPlusCe object and to GM.
''' The caller then sets Evaso and DocId, and setting DocId refreshes the DocId grid. GM's
''' decimal-places and grid-binding events are answered by GoPlusCe, and GM's Close event closes the
''' form.
''' </summary>
Public Class fwDocRig

    Private m_DocId As Integer
    Private m_PlusCe As GoPlusCe

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Must run before DocId, Evaso or any GM event, because they all rely on m_PlusCe and on
    ''' controls that InitializeControls has prepared.
    ''' </summary>
    Public Sub LoadForm(ByRef PlusCe As GoPlusCe)
        m_PlusCe = PlusCe
        m_PlusCe.InitializeForm(Me)
        m_PlusCe.InitializeGoMask(Me, GM)
        GM.InitializeControls()
    End Sub

    Public WriteOnly Property DocId() As Integer
        Set(ByVal Value As Integer)
            ' The value is written before GridRefresh, so the refresh runs with the new DocId
            ' already in GM. Any Evaso value should therefore be set before DocId.
            GM.Value("DocId") = Value
            GM.GridRefresh("DocId")
        End Set
    End Property

    Public WriteOnly Property Evaso() As String
        Set(ByVal Value As String)
            GM.Value("Evaso") = Value
        End Set
    End Property

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    Private Sub GM_GetNumberDecimals(ByVal Name As String, ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String, ByRef NumberDecimals As Short) Handles GM.GetNumberDecimals
        ' Only the type and value decide the count; Name is ignored.
        NumberDecimals = m_PlusCe.GetNumberDecimals(NumberDecimalType, NumberDecimalValue)
    End Sub

    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As System.Windows.Forms.BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)
    End Sub
End Class
