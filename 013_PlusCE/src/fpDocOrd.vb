' Shows a grid of order document rows and lets the user pick one, returning its row id, lot,
' expiry and residual quantity through read-only properties. The caller runs LoadForm first, which
' wires the GoMask control GM to the shared GoPlusCe object and loads the terminal app settings.
' The caller then sets HostId, JDep, DocId and DocOrdId through the write-only properties. Picking
' an acceptable row clears the Cancel flag. Deleting a row is allowed only when the app setting
' TpRigaPrelOrd is "D"; after the user confirms, it calls the hide stored procedure.
Imports System.Data.SqlClient
Imports GoMaskCE

Partial Public Class fpDocOrd

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private m_RigaId As Int32
    Private m_YLotto As String
    Private m_DScadenza As Int32
    Private m_QtResiduo As Decimal
    ''' <summary>
    ''' Set to True in LoadForm and turned False only when a row is accepted, so a caller reading
    ''' Cancel after the form closes can tell whether anything was chosen.
    ''' </summary>
    Private m_Cancel As Boolean

    ''' <summary>
    ''' Terminal app settings filled by GetDataTerminaliApp in LoadForm; GM_RowDeleting and the
    ''' caption both depend on its TpRigaPrelOrd value.
    ''' </summary>
    Private m_RstApp As GoPlusCe.TerminaliAppType

    Private m_PlusCe As GoPlusCe
    Public Sub LoadForm(ByRef PlusCe As GoPlusCe)

        m_PlusCe = PlusCe

        Call m_PlusCe.InitializeForm(Me)
        Call m_PlusCe.InitializeGoMask(Me, GM)
        Call GM.InitializeControls()

        GM.Value("AppId") = m_PlusCe.AppId

        Call m_PlusCe.GetDataTerminaliApp(m_PlusCe.AppId, m_RstApp)

        ' The DEL hint appears in the caption only when hiding is enabled, matching the check made
        ' in GM_RowDeleting.
        Me.Text = IIf(m_RstApp.TpRigaPrelOrd = "D", "DEL=Nasconde riga", "")

        m_Cancel = True

    End Sub
    Public WriteOnly Property HostId() As String
        Set(ByVal Value As String)
            GM.Value("HostId") = Value
        End Set
    End Property
    Public WriteOnly Property JDep() As String
        Set(ByVal Value As String)
            GM.Value("JDep") = Value
        End Set
    End Property
    Public WriteOnly Property DocId() As Int32
        Set(ByVal Value As Int32)
            GM.Value("DocId") = Value
        End Set
    End Property
    ''' <summary>
    ''' Only this setter refreshes the grid; the other setters just store their value in GM.
    ''' </summary>
    Public WriteOnly Property DocOrdId() As Int32
        Set(ByVal Value As Int32)
            GM.Value("DocOrdId") = Value
            GM.GridRefresh("DocOrdId")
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
    Public ReadOnly Property DScadenza() As Int32
        Get
            DScadenza = m_DScadenza
        End Get
    End Property
    Public ReadOnly Property QtResiduo() As Decimal
        Get
            QtResiduo = m_QtResiduo
        End Get
    End Property

    Public ReadOnly Property Cancel() As Boolean
        Get
            Cancel = m_Cancel
        End Get
    End Property

#Region " Events GoMask "

    ''' <summary>
    ''' In lot mode, a row whose TpLotto is not "N" is drawn bold while its YLotto is empty and
    ''' italic once it has one, matching the rows that GM_RowSelected refuses or accepts.
    ''' </summary>
    Private Sub GM_CellPaint(ByVal GridName As String, ByVal ColumnName As String, ByRef BackColor As System.Drawing.Color, ByRef ForeColor As System.Drawing.Color, ByRef TextFontSize As Single, ByRef TextFontStyle As System.Drawing.FontStyle, ByRef RowData As System.Data.DataRowView) Handles GM.CellPaint
        If m_PlusCe.Lotti Then
            If RowData("TpLotto") <> "N" Then
                TextFontStyle = IIf(RowData("YLotto").ToString <> "", FontStyle.Italic, FontStyle.Bold)
            End If
        End If
    End Sub
    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub
    Private Sub GM_GetNumberDecimals(ByVal Name As String, ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String, ByRef NumberDecimals As Short) Handles GM.GetNumberDecimals
        NumberDecimals = m_PlusCe.GetNumberDecimals(NumberDecimalType, NumberDecimalValue)
    End Sub
    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As System.Windows.Forms.BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        Call m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)
    End Sub
    Private Sub GM_RowDelete(ByVal Name As String, ByRef Sender As System.Windows.Forms.DataGrid, ByRef Cancel As Boolean) Handles GM.RowDelete

        ' The HostId stored on GM is sent as Char(12), together with the RigaId read from the
        ' current row of the grid named by Name.
        Using cmd As New SqlClient.SqlCommand("sp_WinCeDocRes_Hide", m_PlusCe.Connection)
            With cmd
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@HostId", SqlDbType.Char, 12).Direction = ParameterDirection.Input
                .Parameters("@HostId").Value = GM.Value("HostId")
                .Parameters.Add("@RigaId", SqlDbType.Int).Direction = ParameterDirection.Input
                .Parameters("@RigaId").Value = GM.Value(Name, , , "RigaId")
                Call m_PlusCe.ExecuteNonQuery(cmd)
            End With
        End Using

    End Sub
    ''' <summary>
    ''' Decides whether GM_RowDelete runs. Example: TpRigaPrelOrd "X" cancels at once without
    ''' prompting; "D" shows the prompt, and answering No, which is the default button, also
    ''' cancels.
    ''' </summary>
    Private Sub GM_RowDeleting(ByVal Name As String, ByRef Sender As System.Windows.Forms.DataGrid, ByRef Deleting As GoMaskCE.GoMaskCE.eDeleting) Handles GM.RowDeleting

        If m_RstApp.TpRigaPrelOrd <> "D" Then
            Deleting = GoMaskCE.GoMaskCE.eDeleting.Cancel
            Exit Sub
        End If

        If m_PlusCe.MsgBoxErr("Nascondo la riga ?", "Nascondo la riga ?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
            Deleting = GoMaskCE.GoMaskCE.eDeleting.Cancel
            Exit Sub
        End If

        Deleting = GoMaskCE.GoMaskCE.eDeleting.Ok

    End Sub
    ''' <summary>
    ''' A lot-managed row (TpLotto other than "N") with a blank YLotto is refused through Cancel,
    ''' leaving m_Cancel True and the fields unchanged. Otherwise the row's values are copied into
    ''' the fields behind the read-only properties.
    ''' </summary>
    Private Sub GM_RowSelected(ByVal Name As String, ByRef Sender As System.Windows.Forms.DataGrid, ByRef Cancel As Boolean) Handles GM.RowSelected

        ' And does not short-circuit in VB, so TpLotto is read from the row even when Lotti is
        ' False.
        If m_PlusCe.Lotti And GM.Value(Name, , , "TpLotto").ToString.Trim <> "N" Then
            If GM.Value(Name, , , "YLotto").ToString.Trim = "" Then
                Cancel = True
                Exit Sub
            End If
        End If

        m_Cancel = False

        m_RigaId = GM.Value(Name, , , "RigaId")
        m_YLotto = GM.Value(Name, , , "YLotto")
        m_DScadenza = GM.Value(Name, , , "DScadenza")
        m_QtResiduo = GM.Value(Name, , , "QtResiduo")

    End Sub

#End Region

End Class
