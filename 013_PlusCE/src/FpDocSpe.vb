''' <summary>
''' Form showing a grid of rows for one document, loaded through the shared GoPlusCe instance.
''' LoadForm must run before anything else, because m_PlusCe stays Nothing until then. Grid binding,
''' decimal counts and the expiry column text are all obtained from GoPlusCe. When GoPlusCe.Lotti is
''' set, the lot and expiry columns are made visible before GM.InitializeControls runs. Setting
''' DocId only stores the value, whereas setting DocSpeId also refreshes the grid, so DocId should
''' be assigned first.
''' </summary>
Public Class fpDocSpe

    Private m_PlusCe As GoPlusCe

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Sub LoadForm(ByRef PlusCe As GoPlusCe)
        m_PlusCe = PlusCe
        m_PlusCe.InitializeForm(Me)
        m_PlusCe.InitializeGoMask(Me, GM)
        ' Column visibility is adjusted before GM.InitializeControls is called.
        ImpostaControlli()
        GM.InitializeControls()
    End Sub

    Public WriteOnly Property DocId() As Integer
        Set(ByVal Value As Integer)
            GM.Value("DocId") = Value
        End Set
    End Property

    Public WriteOnly Property DocSpeId() As Integer
        Set(ByVal Value As Integer)
            GM.Value("DocSpeId") = Value
            GM.GridRefresh("DocSpeId")
        End Set
    End Property

    Private Sub GM_CellFormat(ByVal GridName As String, ByVal ColumnName As String, ByRef TextData As String, ByRef RowData As System.Data.DataRowView) Handles GM.CellFormat
        Select Case ColumnName
            Case "DScadenza"
                ' Only the DScadenza column is reformatted. Its text comes from both TpLotto and
                ' DScadenza of the same row, while other columns keep their default text.
                TextData = m_PlusCe.DScadenzaLottoToText(GM, RowData("TpLotto"), RowData("DScadenza"))
        End Select
    End Sub

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    Private Sub GM_GetNumberDecimals(ByVal Name As String, ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String, ByRef NumberDecimals As Short) Handles GM.GetNumberDecimals
        NumberDecimals = m_PlusCe.GetNumberDecimals(NumberDecimalType, NumberDecimalValue)
    End Sub

    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As System.Windows.Forms.BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind

        m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)

    End Sub

    Private Sub ImpostaControlli()
        ' When Lotti is False nothing is changed, and the two columns keep the visibility they
        ' already had.
        If m_PlusCe.Lotti Then
            With GM
                .Visible("Grid", "YLotto") = True
                .Visible("Grid", "DScadenza") = True
            End With
        End If
    End Sub

End Class
