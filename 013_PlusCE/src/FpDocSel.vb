Public Class fpDocSel

    ''' <summary>
    ''' Set only through the HostId property. It is read by both stored-procedure calls, so it must
    ''' be set before the user selects rows.
    ''' </summary>
    Private m_HostId As String
    ''' <summary>
    ''' LoadForm replaces this instance with the caller's GoPlusCe. Every handler uses whichever
    ''' instance is held when it runs.
    ''' </summary>
    Private m_PlusCe As New GoPlusCe()

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' The caller's GoPlusCe is stored first, so the form and GM are initialized against it.
    ''' GM.InitializeControls runs last.
    ''' </summary>
    Public Sub LoadForm(ByRef PlusCe As GoPlusCe)
        m_PlusCe = PlusCe
        m_PlusCe.InitializeForm(Me)
        m_PlusCe.InitializeGoMask(Me, GM)
        GM.InitializeControls()
    End Sub

    ''' <summary>
    ''' Besides keeping the id for the stored-procedure calls, the setter also writes it into GM
    ''' under "HostId" and refreshes the "HostId" grid.
    ''' </summary>
    Public WriteOnly Property HostId() As String
        Set(ByVal Value As String)
            m_HostId = Value
            GM.Value("HostId") = Value
            GM.GridRefresh("HostId")
        End Set
    End Property

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    ''' <summary>
    ''' This handler and the next two drop Name and pass every other argument to the matching
    ''' GoPlusCe method, which fills the ByRef results and Cancel.
    ''' </summary>
    Private Sub GM_SearchGrid(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean) Handles GM.SearchGrid
        m_PlusCe.SearchGrid(TableName, SearchKey, SearchDirect, ReturnField, Value, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, Cancel)
    End Sub

    Private Sub GM_SearchTable(ByVal Name As String, ByVal TableName As String, ByVal ReturnField As String, ByVal Value1 As String, ByVal Value2 As String, ByVal Value3 As String, ByVal Value4 As String, ByVal Value5 As String, ByVal Value6 As String, ByRef Text As String, ByRef Cancel As Boolean) Handles GM.SearchTable
        m_PlusCe.SearchTable(TableName, ReturnField, Value1, Value2, Value3, Value4, Value5, Value6, Text, Cancel)
    End Sub

    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As System.Windows.Forms.BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind

        m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)

    End Sub

    Private Sub GM_RowSelected(ByVal Name As String, ByRef Sender As System.Windows.Forms.DataGrid, ByRef Cancel As Boolean) Handles GM.RowSelected
        ' The row's Sel is flipped before the call, so @Sel below carries the new state. For
        ' example, a row at False is saved as True.
        GM.Value(Name, , , "Sel") = Not GM.Value(Name, , , "Sel")
        ' The Using block disposes only the command. The connection belongs to m_PlusCe and stays
        ' open.
        Using sc As New SqlClient.SqlCommand("sp_WinCeDocSel_Sel", m_PlusCe.Connection)
            With sc
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@HostId", SqlDbType.Char, 12).Direction = ParameterDirection.Input
                .Parameters("@HostId").Value = m_HostId
                .Parameters.Add("@DocId", SqlDbType.Int).Direction = ParameterDirection.Input
                .Parameters("@DocId").Value = GM.Value(Name, , , "DocId")
                .Parameters.Add("@TpOp", SqlDbType.Char, 1).Direction = ParameterDirection.Input
                ' @TpOp is left blank here and the choice travels in @Sel, which is the reverse of
                ' the key-function path.
                .Parameters("@TpOp").Value = ""
                .Parameters.Add("@Sel", SqlDbType.Bit).Direction = ParameterDirection.Input
                .Parameters("@Sel").Value = GM.Value(Name, , , "Sel")
                m_PlusCe.ExecuteNonQuery(sc)
            End With
        End Using
    End Sub

    Private Sub GM_KeyFunction(ByVal Name As String, ByVal KeyFunctionName As String, ByVal KeyCode As String, ByRef FocusControlName As String, ByRef Cancel As Boolean) Handles GM.KeyFunction

        Select Case KeyFunctionName
            Case "Fz_Sel", "Fz_UnSel"
                ' Both key functions share one call and differ only in @TpOp. Any other
                ' KeyFunctionName falls through without effect.
                Using sc As New SqlClient.SqlCommand("sp_WinCeDocSel_Sel", m_PlusCe.Connection)
                    With sc
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.Add("@HostId", SqlDbType.Char, 12).Direction = ParameterDirection.Input
                        .Parameters("@HostId").Value = m_HostId
                        .Parameters.Add("@DocId", SqlDbType.Int).Direction = ParameterDirection.Input
                        .Parameters("@DocId").Value = GM.Value(Name, , , "DocId")
                        .Parameters.Add("@TpOp", SqlDbType.Char, 1).Direction = ParameterDirection.Input
                        ' StrComp with CompareMethod.Text ignores case. "Fz_Sel" yields "S", and
                        ' the only other name that reaches this point, "Fz_UnSel", yields "U".
                        .Parameters("@TpOp").Value = IIf(StrComp(KeyFunctionName, "Fz_Sel", CompareMethod.Text) = 0, "S", "U")
                        .Parameters.Add("@Sel", SqlDbType.Bit).Direction = ParameterDirection.Input
                        ' @Sel is fixed at False here because the operation is carried by @TpOp.
                        .Parameters("@Sel").Value = False
                        m_PlusCe.ExecuteNonQuery(sc)
                    End With
                End Using
                ' Unlike the row click, which updates one row in place, this call may change many
                ' rows, so the grid is reloaded.
                GM.GridRefresh("HostId")
        End Select


    End Sub

End Class
