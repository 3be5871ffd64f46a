' Runs a data-entry screen that records read items. Setting AppId loads the terminal application
' record into m_RstApp, and that record then decides the page layout, field states, default values
' and whether a grid of read rows is kept. Validation events look up the item, lot and expiry
' through GoArticoloCE and GoLottoCE and copy the results into GM fields. Each accepted read,
' whether posted automatically on a complete read or through CmdOk, goes through
' MovimentoInventario, which adds a grid row, updates the running total and summary fields, and
' calls the sp_WinCeInv_Ins stored procedure. AppId must be set before the form is used, because
' every handler reads m_RstApp.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports GoMaskCE

Public Class fpInvent

#Region "Proprietà"

    Private m_AppId As Integer
    Private m_JTerminale As String
    ''' <summary>
    ''' True unless StDDoc, StJDep and StJVano are all "N". It decides whether the Tes and Rig pages
    ''' are kept and whether Escape on Ca sends focus back to DDoc.
    ''' </summary>
    Private m_TesPage As Boolean
    ''' <summary>
    ''' True only when StGrdRighe is "R". When it is false, m_Table is never created and
    ''' MovimentoInventario adds no rows.
    ''' </summary>
    Private m_GrdRighe As Boolean
    ''' <summary>
    ''' Running sum of Qt over every movement posted since AppId was last set; the setter resets it
    ''' to 0.
    ''' </summary>
    Private m_TotQt As Decimal
    ''' <summary>
    ''' Holds posted reads with the newest first, and is handed to the grid in GM_GridBind. It stays
    ''' Nothing when m_GrdRighe is false.
    ''' </summary>
    Private m_Table As DataTable
    Private m_PlusCe As New GoPlusCe
    ''' <summary>
    ''' Filled by GetDataTerminaliApp in the AppId setter; all later handlers take their settings
    ''' from it.
    ''' </summary>
    Private m_RstApp As GoPlusCe.TerminaliAppType

    Public WriteOnly Property AppId() As Integer
        Set(ByVal value As Integer)
            m_AppId = value
            m_PlusCe.AppId = m_AppId

            ' Must run first, because every following step, ImpostaControlli included, reads
            ' m_RstApp.
            m_PlusCe.GetDataTerminaliApp(m_AppId, m_RstApp)

            Me.Text = m_RstApp.DesMenu
            m_JTerminale = m_RstApp.JTab
            ' Example: StDDoc "N", StJDep "N", StJVano "S" gives True, so the header pages stay.
            m_TesPage = Not (m_RstApp.StDDoc = "N" And m_RstApp.StJDep = "N" And m_RstApp.StJVano = "N")
            m_GrdRighe = (m_RstApp.StGrdRighe = "R")

            ' Page removal and control states are applied before GM.InitializeControls runs.
            ImpostaControlli()

            GM.InitializeControls()

            If m_GrdRighe Then
                ' Created before ControlsReset and before any grid binding, so GM_GridBind finds
                ' the table already in place.
                m_Table = New DataTable("Table")
                With m_Table.Columns
                    .Add(New DataColumn("Ca", GetType(System.String)))
                    .Add(New DataColumn("DesArt", GetType(System.String)))
                    .Add(New DataColumn("Qt", GetType(System.Decimal)))
                    .Add(New DataColumn("YLotto", GetType(System.String)))
                End With
            End If

            GM.ControlsReset()

            ImpostaValoriDefault()

            ' Resets the total for the newly loaded application.
            m_TotQt = 0
            GM.Focus("DDoc")
        End Set
    End Property

#End Region

#Region "Routine standard"

    ''' <summary>
    ''' The GoPlusCe setup runs after InitializeComponent, so the form's controls, GM among them,
    ''' already exist when they are passed in.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        m_PlusCe.InitializeForm(Me)
        m_PlusCe.InitializeGoMask(Me, GM)
    End Sub

    Private Sub GM_Click(ByVal Name As String) Handles GM.Click
        Select Case Name
            Case "CmdOk"

                ' Posts the current Ca/Qt values, then clears both fields so the next read starts
                ' empty.
                MovimentoInventario()

                ' With StQt "S", RicercaArticolo enables Qt only for incomplete reads; it is
                ' locked again here after the row is confirmed or cancelled.
                If m_RstApp.StQt = "S" Then
                    GM.Enabled("Qt") = False
                End If

                GM.ControlsReset("Ca", "Qt")
                GM.Focus("Ca")

            Case "CmdCancel"
                If m_RstApp.StQt = "S" Then
                    GM.Enabled("Qt") = False
                End If

                GM.Focus("Ca")
        End Select
    End Sub

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    Private Sub GM_GetNumberDecimals(ByVal Name As String, ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String, ByRef NumberDecimals As Short) Handles GM.GetNumberDecimals
        NumberDecimals = m_PlusCe.GetNumberDecimals(NumberDecimalType, NumberDecimalValue)
    End Sub

    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As System.Windows.Forms.BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        ' Binds m_Table, which is Nothing when the grid is not in row mode.
        GridBindingSource.DataSource = m_Table
    End Sub

    ''' <summary>
    ''' Escape steps focus backwards through the row fields: DScadenza goes to YLotto, YLotto goes
    ''' to Ca, and Qt clears the row and returns to Ca.
    ''' </summary>
    Private Sub GM_KeyEscape(ByVal Name As String, ByRef FocusNextControl As String, ByRef Cancel As Boolean) Handles GM.KeyEscape
        Select Case Name
            Case "Ca"
                GM.ControlsReset("Ca", "Qt")

                ' Focus returns to DDoc only when the header page exists, because ImpostaControlli
                ' removes it otherwise.
                If m_TesPage Then FocusNextControl = "DDoc"

            Case "YLotto"
                FocusNextControl = "Ca"

            Case "DScadenza"
                FocusNextControl = "YLotto"

            Case "Qt"
                GM.ControlsReset("Ca", "Qt")
                FocusNextControl = "Ca"
        End Select
    End Sub

    Private Sub GM_SearchGrid(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean) Handles GM.SearchGrid
        m_PlusCe.SearchGrid(TableName, SearchKey, SearchDirect, ReturnField, Value, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, Cancel)
    End Sub

    Private Sub GM_SearchTable(ByVal Name As String, ByVal TableName As String, ByVal ReturnField As String, ByVal Value1 As String, ByVal Value2 As String, ByVal Value3 As String, ByVal Value4 As String, ByVal Value5 As String, ByVal Value6 As String, ByRef Text As String, ByRef Cancel As Boolean) Handles GM.SearchTable
        m_PlusCe.SearchTable(TableName, ReturnField, Value1, Value2, Value3, Value4, Value5, Value6, Text, Cancel)
    End Sub

#End Region

#Region "Controlli"

    Private Sub GM_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles GM.Validating

    End Sub

    Private Sub GM_Validating1(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As GoMaskCE.GoMaskCE.eValidating) Handles GM.Validating1
        Select Case Name
            ' Keeps the title in step with the warehouse fields. With DesMenu "M", JDep "D1" and
            ' JVano "" the title is "M - D1"; with JVano "V2" it becomes "M - D1/V2".
            Case "JDep", "JVano"
                Me.Text = m_RstApp.DesMenu + " - " + _
                                            GM.Value("JDep") + _
                                            IIf(GM.Value("JVano") <> "", "/" + GM.Value("JVano"), "")
        End Select
    End Sub

    Private Sub GM_Validating2(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As GoMaskCE.GoMaskCE.eValidating) Handles GM.Validating2
        Select Case Name
            Case "Ca"
                ' FocusNextControl is passed ByRef, so the item lookup can redirect focus to Qt.
                Validating = RicercaArticolo(FocusNextControl)

            Case "YLotto"
                Validating = RicercaLotto()

            Case "DScadenza"
                Validating = RicercaScadenza()
        End Select
    End Sub

#End Region

#Region "Ricerche"

    ''' <summary>
    ''' Reads the item key fields from GM, runs the lookup, fills the row fields, presets Qt and,
    ''' depending on StQt, either moves focus to Qt or posts the movement at once.
    ''' </summary>
    Private Function RicercaArticolo(ByRef FocusNextControl As String) As GoMaskCE.GoMaskCE.eValidating
        Dim RstArticolo As New GoPlusCe.GoArticoloCE(m_PlusCe)

        With RstArticolo
            .AppId = m_AppId

            ' The same DDoc value serves as both the stock date and the price date.
            .DEsi = GM.Value("DDoc")
            .DPrezzo = GM.Value("DDoc")

            .JDepKey = GM.Value("JDep")

            .CaIdKey = GM.Value("CaId")
            .VarIdKey = GM.Value("VarId")
            .UmIdKey = GM.Value("UmId")
            .CaKey = GM.Value("Ca")

            .Ricerca()
        End With

        ' A True result ends validation with OkAndExit before any field is overwritten.
        If RstArticolo.MsgBoxArticolo() Then Return GoMaskCE.GoMaskCE.eValidating.OkAndExit

        ' The lot check is skipped entirely when NoChkEsiLotto is set.
        If Not m_RstApp.NoChkEsiLotto Then
            If RstArticolo.MsgBoxLotto(GM) Then Return GoMaskCE.GoMaskCE.eValidating.OkAndExit
        End If

        With GM
            .Value("Ca", False) = RstArticolo.Ca
            .Value("CaId") = RstArticolo.CaId
            .Value("VarId") = RstArticolo.VarId
            .Value("UmId") = RstArticolo.UmId
            .Value("TpLotto") = RstArticolo.TpLotto
            .Value("YLotto", False) = RstArticolo.YLotto
            .Value("DScadenza", False) = RstArticolo.DScadenza
            .Value("DesArt") = RstArticolo.DesArt
            .Value("Um") = RstArticolo.Um
            .Value("QtEsi") = RstArticolo.QtEsi
            .Value("QtRil") = RstArticolo.QtRil
            .Value("QtCartone") = RstArticolo.QtCartone
        End With

        m_PlusCe.ImpostaControlliLotto(GM)

        ' Qt is preset only on a complete read. Otherwise the value already entered stays.
        If RstArticolo.CompleteRead Then
            Select Case m_RstApp.TpQtInv
                Case "0"
                    ' Uses the remaining quantity, never below zero. QtEsi 10 and QtRil 4 give 6;
                    ' QtEsi 3 and QtRil 5 give 0.
                    GM.Value("Qt") = IIf(RstArticolo.QtEsi - RstArticolo.QtRil > 0, RstArticolo.QtEsi - RstArticolo.QtRil, 0)

                Case "1"
                    GM.Value("Qt") = 1

                Case "2"
                    ' Falls back to 1 when the purchase carton quantity is zero or negative; case
                    ' "3" does the same with the sales carton quantity.
                    GM.Value("Qt") = IIf(RstArticolo.QtCartoneAcq > 0, RstArticolo.QtCartoneAcq, 1)

                Case "3"
                    GM.Value("Qt") = IIf(RstArticolo.QtCartoneVen > 0, RstArticolo.QtCartoneVen, 1)

            End Select
        End If

        Select Case m_RstApp.StQt
            ' In these modes a complete read only moves focus to Qt, and the row is posted later
            ' through CmdOk.
            Case "I", "O"
                'Solo bar code, vado sul campo quantità
                If RstArticolo.CompleteRead Then
                    FocusNextControl = "Qt"
                End If

            Case Else
                If m_RstApp.StQt = "S" Then
                    ' Qt becomes editable only when the read was incomplete.
                    GM.Enabled("Qt") = Not RstArticolo.CompleteRead
                End If

                If RstArticolo.CompleteRead Then
                    ' In every other mode a complete read is posted immediately, the row is
                    ' cleared, a beep plays, and OkAndExit ends validation.
                    MovimentoInventario()

                    GM.ControlsReset("Ca", "Qt")

                    m_PlusCe.PlayBeep(GoPlusCe.PlayBeepTypes.PlayBeepOk)

                    Return GoMaskCE.GoMaskCE.eValidating.OkAndExit
                End If

        End Select

        Return GoMaskCE.GoMaskCE.eValidating.Ok

    End Function

    ''' <summary>
    ''' Looks up the lot typed in YLotto for the current item and warehouse, then refreshes YLotto,
    ''' DScadenza, the stock quantities, and Qt.
    ''' </summary>
    Private Function RicercaLotto() As GoMaskCE.GoMaskCE.eValidating
        Dim RstLotto As New GoPlusCe.GoLottoCE(m_PlusCe)

        With RstLotto
            .AppId = m_AppId

            .DEsi = GM.Value("DDoc")

            .JDep = GM.Value("JDep")
            .CaId = GM.Value("CaId")
            .VarId = GM.Value("VarId")
            .UmId = GM.Value("UmId")

            .YLottoKey = GM.Value("YLotto")
            .Ricerca()
        End With

        If Not m_RstApp.NoChkEsiLotto Then
            If RstLotto.MsgBoxLotto() Then Return GoMaskCE.GoMaskCE.eValidating.OkAndExit
        End If

        With GM
            .Value("YLotto") = RstLotto.YLotto
            .Value("DScadenza") = RstLotto.DScadenza

            ' Same clamp as TpQtInv "0", but applied here whatever TpQtInv is set to.
            .Value("Qt") = IIf(RstLotto.QtEsi - RstLotto.QtRil > 0, RstLotto.QtEsi - RstLotto.QtRil, 0)
            .Value("QtEsi") = RstLotto.QtEsi
            .Value("QtRil") = RstLotto.QtRil
        End With

        Return GoMaskCE.GoMaskCE.eValidating.Ok
    End Function

    ''' <summary>
    ''' Looks up the lot together with its expiry date and only reports problems through the message
    ''' checks; no GM field is written here.
    ''' </summary>
    Private Function RicercaScadenza() As GoMaskCE.GoMaskCE.eValidating
        Dim RstLotto As New GoPlusCe.GoLottoCE(m_PlusCe)

        With RstLotto
            .AppId = m_AppId

            .DEsi = GM.Value("DDoc")

            .JDep = GM.Value("JDep")
            .CaId = GM.Value("CaId")
            .VarId = GM.Value("VarId")
            .UmId = GM.Value("UmId")

            .YLottoKey = GM.Value("YLotto")
            .DScadenzaKey = GM.Value("DScadenza")
            .Ricerca()
        End With

        If Not m_RstApp.NoChkEsiLotto Then
            ' The lot check runs before the expiry check, and either one returning True ends
            ' validation with OkAndExit.
            If RstLotto.MsgBoxLotto() Then Return GoMaskCE.GoMaskCE.eValidating.OkAndExit
            If RstLotto.MsgBoxScadenza(GM) Then Return GoMaskCE.GoMaskCE.eValidating.OkAndExit
        End If

        Return GoMaskCE.GoMaskCE.eValidating.Ok

    End Function

#End Region

#Region "Movimento Inventario"

    ''' <summary>
    ''' Shared by the CmdOk click and the automatic post in RicercaArticolo. It reads everything
    ''' from the current GM values, so those must be filled before it is called.
    ''' </summary>
    Private Sub MovimentoInventario()
        Dim strMsg As String = ""
        Dim RigaTable As DataRow

        If m_GrdRighe Then
            RigaTable = m_Table.NewRow
            RigaTable("Ca") = GM.Value("Ca")
            RigaTable("DesArt") = GM.Value("DesArt")
            RigaTable("Qt") = GM.Value("Qt")
            ' Stores the lot text and the expiry text joined by "-" in one column.
            RigaTable("YLotto") = GM.TextValue("YLotto") & "-" & m_PlusCe.DScadenzaLottoToText(GM, GM.Value("TpLotto"), GM.Value("DScadenza"))
            ' Inserting at index 0 keeps the most recent read at the top of the grid.
            m_Table.Rows.InsertAt(RigaTable, 0)

            GM.GridRefresh("DocId")
        End If

        ' Example: two posts with Qt 2 and then 3 leave TotQt at 5.
        m_TotQt += GM.Value("Qt")
        GM.Value("TotQt") = m_TotQt

        ' With Qt 2, QtRil 5 and QtEsi 10 the first line reads QTY 2 - DETECTED 7 - STOCK 10, with
        ' each number passed through FormatText. Ca and DesArt follow on separate lines.
        GM.Value("CaUltRead") = ("QTY " & _
                        GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, GM.Value("Qt")) & " - " & _
                        "DETECTED " & _
                        GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, GM.Value("Qt") + GM.Value("QtRil")) & " - " & _
                        "STOCK " & _
                        GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, GM.Value("QtEsi")) & _
                        vbNewLine) + GM.Value("Ca") + vbNewLine + GM.Value("DesArt")

        GM.Value("YLottoUltRead") = GM.TextValue("YLotto") & " - " & m_PlusCe.DScadenzaLottoToText(GM, GM.Value("TpLotto"), GM.Value("DScadenza"))

        ' The Using block disposes the command; the connection belongs to m_PlusCe and is left
        ' open.
        Using Cmd As New SqlCommand("sp_WinCeInv_Ins", m_PlusCe.Connection)

            With Cmd
                .CommandType = CommandType.StoredProcedure
                ' Valori di input
                .Parameters.Add("@AppId", System.Data.SqlDbType.Int)
                .Parameters("@AppId").Direction = ParameterDirection.Input
                .Parameters("@AppId").Value = m_AppId

                .Parameters.Add("@DDoc", System.Data.SqlDbType.Int)
                .Parameters("@DDoc").Direction = ParameterDirection.Input
                .Parameters("@DDoc").Value = GM.Value("DDoc")

                .Parameters.Add("@JDep", System.Data.SqlDbType.VarChar, 4)
                .Parameters("@JDep").Direction = ParameterDirection.Input
                .Parameters("@JDep").Value = GM.Value("JDep")

                .Parameters.Add("@JVano", System.Data.SqlDbType.VarChar, 4)
                .Parameters("@JVano").Direction = ParameterDirection.Input
                .Parameters("@JVano").Value = GM.Value("JVano")

                .Parameters.Add("@CaId", System.Data.SqlDbType.Int)
                .Parameters("@CaId").Direction = ParameterDirection.Input
                .Parameters("@CaId").Value = GM.Value("CaId")

                .Parameters.Add("@VarId", System.Data.SqlDbType.Int)
                .Parameters("@VarId").Direction = ParameterDirection.Input
                .Parameters("@VarId").Value = GM.Value("VarId")

                .Parameters.Add("@YLotto", System.Data.SqlDbType.VarChar, 30)
                .Parameters("@YLotto").Direction = ParameterDirection.Input
                .Parameters("@YLotto").Value = GM.Value("YLotto")

                .Parameters.Add("@DScadenza", System.Data.SqlDbType.Int)
                .Parameters("@DScadenza").Direction = ParameterDirection.Input
                .Parameters("@DScadenza").Value = GM.Value("DScadenza")

                .Parameters.Add("@Qt", System.Data.SqlDbType.Decimal)
                .Parameters("@Qt").Direction = ParameterDirection.Input
                ' Precision 18 with scale 5 lets Qt carry up to five decimal places.
                .Parameters("@Qt").Precision = 18
                .Parameters("@Qt").Scale = 5
                .Parameters("@Qt").Value = GM.Value("Qt")

                ' Valori di output
                .Parameters.Add("@MsgErrore", System.Data.SqlDbType.VarChar, 1000)
                ' The procedure reports problems through this output parameter. It is read only
                ' after execution.
                .Parameters("@MsgErrore").Direction = ParameterDirection.Output

                ' Esecuzione
                m_PlusCe.ExecuteNonQuery(Cmd)

                ' Valori di output
                strMsg = .Parameters("@MsgErrore").Value
            End With

        End Using

        ' The message box appears only when the procedure returned text, and the grid row and
        ' totals are already updated by this point.
        If Not String.IsNullOrEmpty(strMsg) Then MsgBox(strMsg, vbInformation, m_PlusCe.TitleApp)

    End Sub

#End Region

#Region "Imposta Controlli e Valori Default"

    Private Sub fpInvent_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Releases GoPlusCe resources when the form closes.
        m_PlusCe.Destroy()
    End Sub

    ''' <summary>
    ''' Maps each m_RstApp state setting onto the matching GM field. Um and Qt both follow StQt, and
    ''' CmdOk and CmdCancel both follow StCmdRighe.
    ''' </summary>
    Private Sub ImpostaControlli()
        If Not m_TesPage Then
            ' The Tes and Rig pages are removed together when there is no header input.
            GM.PageRemove("Tes")
            GM.PageRemove("Rig")
        End If

        With GM
            .TextBarCodeSuffix() = Convert.ToInt16(m_PlusCe.BarCodeSuffix)

            .State("DDoc") = m_RstApp.StDDoc
            .State("JDep") = m_RstApp.StJDep
            .State("JVano") = m_RstApp.StJVano
            .State("DesArt") = m_RstApp.StDesArt
            .State("YLotto") = m_RstApp.StYLotto
            .State("DScadenza") = m_RstApp.StDScadenza
            .State("QtCartone") = m_RstApp.StQtCartone
            .State("Um") = m_RstApp.StQt
            .State("Qt") = m_RstApp.StQt
            .State("QtEsi") = m_RstApp.StQtEsi
            .State("QtRil") = m_RstApp.StQtRil
            .State("CaUltRead") = m_RstApp.StUltArtRead
            .State("YLottoUltRead") = m_RstApp.StUltLottoRead
            .State("TotQt") = m_RstApp.StTotQt
            ' The height is passed as text with an "X" suffix, so HtDesArt 3 becomes "3X".
            .ControlHeight("DesArt") = m_RstApp.HtDesArt.ToString & "X"
            .State("CmdOk") = m_RstApp.StCmdRighe
            .State("CmdCancel") = m_RstApp.StCmdRighe
        End With

        If m_RstApp.StGrdRighe = "R" Then
            ' The row grid gets state "R" when the bar-code suffix is non-zero and "I" when it is
            ' zero; any StGrdRighe other than "R" hides it with "N".
            GM.State("GrdRig") = IIf((Convert.ToInt16(m_PlusCe.BarCodeSuffix) <> 0), "R", "I")
        Else
            GM.State("GrdRig") = "N"
        End If
    End Sub

    ''' <summary>
    ''' Presets DDoc to m_PlusCe.DateNow and fills warehouse and bay from the application record,
    ''' then runs the table lookups for the Tes page with those values.
    ''' </summary>
    Private Sub ImpostaValoriDefault()
        With GM
            .Value("DDoc", False) = m_PlusCe.DateNow
            .Value("JDep", False) = m_RstApp.JDep
            .Value("JVano", False) = m_RstApp.JVano
        End With

        GM.SearchTableControls("Tes")
    End Sub

#End Region

End Class
