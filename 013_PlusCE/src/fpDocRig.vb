' Lists the lines of a document chosen by DocId and lets the user pick one, exposing its RigaId
' and YLotto, or delete a line with DEL through a stored procedure. LoadForm must run first: it
' binds GM to the shared GoPlusCe object and adjusts the columns for lot mode before the controls
' are initialized. Setting DocId then loads the grid, and Cancel stays True unless a row is
' selected.
Imports System.Data.SqlClient
Imports GoMaskCE

Partial Public Class fpDocRig

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private m_DocId As Int32
    Private m_RigaId As Int32
    Private m_YLotto As String
    Private m_Cancel As Boolean

    Private m_PlusCe As GoPlusCe
    Public Sub LoadForm(ByRef PlusCe As GoPlusCe)

        m_PlusCe = PlusCe

        Call m_PlusCe.InitializeForm(Me)
        Me.Text = "DEL=Cancella riga"
        Call m_PlusCe.InitializeGoMask(Me, GM)
        ' Column visibility and widths are set before GM.InitializeControls runs.
        Call ImpostaControlli()
        Call GM.InitializeControls()

        m_Cancel = True

    End Sub
    Public WriteOnly Property DocId() As Int32
        Set(ByVal Value As Int32)
            GM.Value("DocId") = Value
            GM.GridRefresh("DocId")
        End Set
    End Property
    Public ReadOnly Property RigaId() As Int32
        Get
            RigaId = m_RigaId
        End Get
    End Property
    Public ReadOnly Property YLotto() As String
        Get
            YLotto = m_YLotto
        End Get
    End Property
    Public ReadOnly Property Cancel() As Boolean
        Get
            Cancel = m_Cancel
        End Get
    End Property

#Region " Events GoMask "

    ''' <summary>
    ''' Only the DScadenza column is reformatted; its text comes from DScadenzaLottoToText, using
    ''' the row's TpLotto and DScadenza, and other columns keep their default text.
    ''' </summary>
    Private Sub GM_CellFormat(ByVal GridName As String, ByVal ColumnName As String, ByRef TextData As String, ByRef RowData As System.Data.DataRowView) Handles GM.CellFormat
        Select Case ColumnName
            Case "DScadenza"
                TextData = m_PlusCe.DScadenzaLottoToText(GM, RowData("TpLotto"), RowData("DScadenza"))
        End Select
    End Sub
    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub
    ''' <summary>
    ''' There is no lot check here, unlike the order form: any selected row clears m_Cancel and
    ''' copies RigaId and YLotto.
    ''' </summary>
    Private Sub GM_RowSelected(ByVal Name As String, ByRef Sender As System.Windows.Forms.DataGrid, ByRef Cancel As Boolean) Handles GM.RowSelected

        m_Cancel = False

        m_RigaId = GM.Value(Name, , , "RigaId")
        m_YLotto = GM.Value(Name, , , "YLotto")

    End Sub
    Private Sub GM_GetNumberDecimals(ByVal Name As String, ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String, ByRef NumberDecimals As Short) Handles GM.GetNumberDecimals
        NumberDecimals = m_PlusCe.GetNumberDecimals(NumberDecimalType, NumberDecimalValue)
    End Sub
    Private Sub GM_RowDelete(ByVal Name As String, ByRef Sender As System.Windows.Forms.DataGrid, ByRef Cancel As Boolean) Handles GM.RowDelete

        ' Removes the line by the RigaId of the current grid row, using the shared connection and
        ' ExecuteNonQuery of GoPlusCe.
        Using cmd As New SqlClient.SqlCommand("sp_WinCeDocRig_Del", m_PlusCe.Connection)
            With cmd
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@RigaId", SqlDbType.Int).Direction = ParameterDirection.Input
                .Parameters("@RigaId").Value = GM.Value(Name, , , "RigaId")
                Call m_PlusCe.ExecuteNonQuery(cmd)
            End With
        End Using

    End Sub
    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As System.Windows.Forms.BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        Call m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)
    End Sub

#End Region

    ''' <summary>
    ''' Runs only in lot mode: it shows the lot and expiry columns and splits the grid width
    ''' 40/30/30 among Ca, YLotto and Qt. Without lots, the designer layout is kept.
    ''' </summary>
    Private Sub ImpostaControlli()
        If m_PlusCe.Lotti Then
            With GM
                .Visible("Grid", "YLotto") = True
                .Visible("Grid", "DScadenza") = True
                .ControlWidth("Grid", "Ca") = "40%Grid"
                .ControlWidth("Grid", "YLotto") = "30%Grid"
                .ControlWidth("Grid", "Qt") = "30%Grid"
            End With
        End If
    End Sub

End Class
