' Runs a stock-correction entry form on a mobile terminal that uses the GoMaskCE mask GM. Setting
' AppId loads the app's configuration record into m_RstApp, which drives control states, default
' values and focus order. Validating Ca, YLotto and DScadenza looks up the article or lot and
' fills the mask. CmdOk sends the mask values to the stored procedure sp_WinCe_RettificaEsistenza
' and may then update the article's stock-level fields. The shared GoPlusCe helper provides the
' connection, user and date, and is destroyed when the form closes.
Imports System.Data.SqlClient

Public Class fpRetEsi

    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione critica Windows Form.
        InitializeComponent()

        'Aggiungere il codice di inizializzazione dopo la chiamata a InizializeComponent
        m_PlusCe.InitializeForm(Me)
        ' Runs after InitializeComponent so the form's controls, including GM, already exist when
        ' the helper binds to the mask.
        m_PlusCe.InitializeGoMask(Me, GM)
    End Sub

    ''' <summary>
    ''' Must be set once after construction, because the form is unusable until then: nothing else
    ''' loads m_RstApp or initializes the mask controls.
    ''' </summary>
    Public WriteOnly Property AppId() As Integer
        Set(ByVal Value As Integer)
            m_AppId = Value
            m_PlusCe.AppId = m_AppId 'Lo trasferisco in quanto lo utilizza nelle varie ricerche

            ' Fills m_RstApp by reference; the title, the control states, the defaults and every
            ' later St* check read from this record.
            m_PlusCe.GetDataTerminaliApp(m_AppId, m_RstApp)
            Me.Text = m_RstApp.DesMenu
            m_JTerminale = m_RstApp.JTab

            ImpostaControlli()

            ' Control states are applied by ImpostaControlli first, then the mask initializes its
            ' controls.
            GM.InitializeControls()
            ' Defaults come last because ImpostaValoriDefault starts with a full ControlsReset;
            ' DDoc and JDep are therefore the only prefilled values.
            ImpostaValoriDefault()
            GM.Focus("Ca")
        End Set
    End Property

    Private m_AppId As Integer
    Private m_JTerminale As String
    ''' <summary>
    ''' Shared helper for connection, user, date and lookups; released in fpRetEsi_Closed through
    ''' Destroy.
    ''' </summary>
    Private m_PlusCe As New GoPlusCe
    ''' <summary>
    ''' Per-app configuration whose St* fields hold the state of each mask field; "I" or "O" enables
    ''' the extra article-field handling in GM_Click and RicercaArticolo.
    ''' </summary>
    Private m_RstApp As GoPlusCe.TerminaliAppType

    ' GESTIONE MASCHERA ////////////////////////////////////////////////////////////////////////
    Private Sub GM_Click(ByVal Name As String) Handles GM.Click
        ' Handles the mask's button clicks; CmdOk saves one correction and readies the mask for
        ' the next article.
        Dim cmd As SqlCommand

        Select Case Name
            Case "CmdOk"
                ' Each parameter is typed and sized explicitly; Qt is sent as decimal(18,5), and
                ' the user and insertion date come from the helper rather than the mask.
                cmd = New SqlCommand("sp_WinCe_RettificaEsistenza", m_PlusCe.Connection)
                Try
                    With cmd
                        .CommandType = CommandType.StoredProcedure

                        .Parameters.Add("@DDoc", SqlDbType.Int)
                        .Parameters("@DDoc").Direction = ParameterDirection.Input
                        .Parameters("@DDoc").Value = GM.Value("DDoc")

                        .Parameters.Add("@JDep", SqlDbType.VarChar, 4)
                        .Parameters("@JDep").Direction = ParameterDirection.Input
                        .Parameters("@JDep").Value = GM.Value("JDep")

                        .Parameters.Add("@CaId", SqlDbType.Int)
                        .Parameters("@CaId").Direction = ParameterDirection.Input
                        .Parameters("@CaId").Value = GM.Value("CaId")

                        .Parameters.Add("@VarId", SqlDbType.Int)
                        .Parameters("@VarId").Direction = ParameterDirection.Input
                        .Parameters("@VarId").Value = GM.Value("VarId")

                        .Parameters.Add("@YLotto", SqlDbType.VarChar, 30)
                        .Parameters("@YLotto").Direction = ParameterDirection.Input
                        .Parameters("@YLotto").Value = GM.Value("YLotto")

                        .Parameters.Add("@DScadenza", SqlDbType.Int)
                        .Parameters("@DScadenza").Direction = ParameterDirection.Input
                        .Parameters("@DScadenza").Value = GM.Value("DScadenza")

                        .Parameters.Add("@Um", SqlDbType.VarChar, 3)
                        .Parameters("@Um").Direction = ParameterDirection.Input
                        .Parameters("@Um").Value = GM.Value("Um")

                        .Parameters.Add("@Qt", SqlDbType.Decimal)
                        .Parameters("@Qt").Direction = ParameterDirection.Input
                        .Parameters("@Qt").Precision = 18
                        .Parameters("@Qt").Scale = 5
                        .Parameters("@Qt").Value = GM.Value("Qt")

                        .Parameters.Add("@UtenteIns", SqlDbType.VarChar, 3)
                        .Parameters("@UtenteIns").Direction = ParameterDirection.Input
                        .Parameters("@UtenteIns").Value = m_PlusCe.Utente

                        .Parameters.Add("@DIns", SqlDbType.Int)
                        .Parameters("@DIns").Direction = ParameterDirection.Input
                        .Parameters("@DIns").Value = m_PlusCe.DateNow

                        ' If this throws, Finally still disposes the command and the exception
                        ' propagates, so the article update and the reset below are skipped.
                        m_PlusCe.ExecuteNonQuery(cmd)
                    End With
                Finally
                    If cmd IsNot Nothing Then
                        cmd.Dispose()
                    End If
                End Try

                'Aggiorna indirizzo logico articolo
                If CStr(m_RstApp.StJUbiArt) = "I" Or CStr(m_RstApp.StJUbiArt) = "O" Or _
                    CStr(m_RstApp.StWmsUdc) = "I" Or CStr(m_RstApp.StWmsUdc) = "O" Or _
                    CStr(m_RstApp.StWmsPos) = "I" Or CStr(m_RstApp.StWmsPos) = "O" Or _
                    CStr(m_RstApp.StScortaMin) = "I" Or CStr(m_RstApp.StScortaMin) = "O" Or _
                    CStr(m_RstApp.StScortaMax) = "I" Or CStr(m_RstApp.StScortaMax) = "O" Or _
                    CStr(m_RstApp.StScortaSic) = "I" Or CStr(m_RstApp.StScortaSic) = "O" Then
                    ' Reached only when at least one of the six fields JUbiArt, WmsUdc, WmsPos,
                    ' ScortaMin, ScortaMax and ScortaSic has state "I" or "O". It then writes all
                    ' six mask values for the article and depot, after the stored procedure has
                    ' succeeded.
                    m_PlusCe.AggiornaArticolo(GM.Value("CaId"), GM.Value("JDep"), GM.Value("JUbiArt"), GM.Value("WmsUdc"), GM.Value("WmsPos"), GM.Value("ScortaMin"), GM.Value("ScortaMax"), GM.Value("ScortaSic"))
                End If

                ' Resets the article-related fields and returns focus to Ca for the next scan;
                ' CmdCancel only moves focus and saves nothing.
                GM.ControlsReset("Ca", "Qt")
                GM.Focus("Ca")

            Case "CmdCancel"
                GM.Focus("Ca")
        End Select

    End Sub

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub


    ''' <summary>
    ''' Delegates decimal-place resolution to the helper by type and value; the field name is not
    ''' used.
    ''' </summary>
    Private Sub GM_GetNumberDecimals(ByVal Name As String, ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String, ByRef NumberDecimals As Short) Handles GM.GetNumberDecimals
        NumberDecimals = m_PlusCe.GetNumberDecimals(NumberDecimalType, NumberDecimalValue)
    End Sub

    ''' <summary>
    ''' Escape on Qt abandons the current article by resetting the fields and sending focus back to
    ''' Ca; other fields keep GM's default Escape behaviour.
    ''' </summary>
    Private Sub GM_KeyEscape(ByVal Name As String, ByRef FocusNextControl As String, ByRef Cancel As Boolean) Handles GM.KeyEscape
        Select Case Name
            Case "Qt"
                GM.ControlsReset("Ca", "Qt")
                FocusNextControl = "Ca"
        End Select
    End Sub


    ''' <summary>
    ''' Pure pass-through to the helper's grid search; results and Cancel flow back through the
    ''' ByRef parameters.
    ''' </summary>
    Private Sub GM_SearchGrid(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean) Handles GM.SearchGrid
        m_PlusCe.SearchGrid(TableName, SearchKey, SearchDirect, ReturnField, Value, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, Cancel)
    End Sub

    Private Sub GM_SearchTable(ByVal Name As String, ByVal TableName As String, ByVal ReturnField As String, ByVal Value1 As String, ByVal Value2 As String, ByVal Value3 As String, ByVal Value4 As String, ByVal Value5 As String, ByVal Value6 As String, ByRef Text As String, ByRef Cancel As Boolean) Handles GM.SearchTable
        m_PlusCe.SearchTable(TableName, ReturnField, Value1, Value2, Value3, Value4, Value5, Value6, Text, Cancel)
    End Sub

    ''' <summary>
    ''' Only Ca, YLotto and DScadenza get custom validation; a Cancel result from the lookups blocks
    ''' leaving the field.
    ''' </summary>
    Private Sub GM_Validating2(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As GoMaskCE.GoMaskCE.eValidating) Handles GM.Validating2
        Select Case Name
            Case "Ca"
                Validating = RicercaArticolo(FocusNextControl)
            Case "YLotto"
                Validating = RicercaLotto()
            Case "DScadenza"
                Validating = RicercaScadenza()
        End Select
    End Sub

    ' FUNZIONI ////////////////////////////////////////////////////////////////////////////////
    Private Sub fpRetEsi_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Releases the helper's resources when the form closes.
        m_PlusCe.Destroy()
    End Sub

    Private Sub ImpostaControlli()
        With GM
            ' Convert.ToInt16 throws if BarCodeSuffix is not convertible to a 16-bit integer,
            ' which would abort the AppId setter before the mask is initialized.
            .TextBarCodeSuffix = Convert.ToInt16(m_PlusCe.BarCodeSuffix)
            .State("DDoc") = m_RstApp.StDDoc
            .State("JDep") = m_RstApp.StJDep
            .State("YLotto") = m_RstApp.StYLotto
            .State("DScadenza") = m_RstApp.StDScadenza
            .State("JUbiARt") = m_RstApp.StJUbiArt
            .State("WmsUdc") = m_RstApp.StWmsUdc
            .State("WmsPos") = m_RstApp.StWmsPos
            .State("ScortaMin") = m_RstApp.StScortaMin
            .State("ScortaMax") = m_RstApp.StScortaMax
            .State("ScortaSic") = m_RstApp.StScortaSic
            ' DCheckEsi and Qt take their states from the same record, so the app configuration
            ' decides whether each field can be edited.
            .State("DCheckEsi") = m_RstApp.StDCheckEsi
            .State("Qt") = m_RstApp.StQt


            ' The height is passed as the HtDesArt number followed by "X".
            .ControlHeight("DesArt") = m_RstApp.HtDesArt.ToString & "X"
        End With
    End Sub

    Private Sub ImpostaValoriDefault()
        ' Clears every control before prefilling, so no values from an earlier app setup remain.
        GM.ControlsReset()
        With GM
            .Value("DDoc", False) = m_PlusCe.DateNow
            .Value("JDep", False) = m_RstApp.JDep
        End With
    End Sub

    ''' <summary>
    ''' Looks up the article from the current mask keys and, on success, copies its data into the
    ''' mask and picks the next field to focus.
    ''' </summary>
    Private Function RicercaArticolo(ByRef FocusNextControl As String) As GoMaskCE.GoMaskCE.eValidating
        Dim goArticoloCE As New GoPlusCe.GoArticoloCE(m_PlusCe)
        With goArticoloCE
            .AppId = m_AppId
            .DEsi = GM.Value("DDoc")
            .JDepKey = GM.Value("JDep")
            .CaIdKey = GM.Value("CaId")
            .VarIdKey = GM.Value("VarId")
            .UmIdKey = GM.Value("UmId")
            .CaKey = GM.Value("Ca")
            .Ricerca()
        End With

        ' Either message check can cancel validation before any mask value is written, leaving the
        ' mask unchanged.
        If goArticoloCE.MsgBoxArticolo() Then Return GoMaskCE.GoMaskCE.eValidating.Cancel
        If goArticoloCE.MsgBoxLotto(GM) Then Return GoMaskCE.GoMaskCE.eValidating.Cancel

        With GM
            .Value("Ca", False) = goArticoloCE.Ca
            .Value("CaId") = goArticoloCE.CaId
            .Value("VarId") = goArticoloCE.VarId
            .Value("UmId") = goArticoloCE.UmId
            .Value("TpLotto") = goArticoloCE.TpLotto
            .Value("YLotto") = goArticoloCE.YLotto
            .Value("DScadenza") = goArticoloCE.DScadenza
            .Value("DesArt") = goArticoloCE.DesArt
            .Value("Um") = goArticoloCE.Um
            .Value("JUbiArt") = goArticoloCE.JUbiArt
            .Value("WmsUdc") = goArticoloCE.WmsUdc
            .Value("WmsPos") = goArticoloCE.WmsPos
            .Value("ScortaMin") = goArticoloCE.ScortaMin
            .Value("ScortaMax") = goArticoloCE.ScortaMax
            .Value("ScortaSic") = goArticoloCE.ScortaSic
            ' Qt is prefilled with the current stock quantity QtEsi, so the user edits the
            ' existing figure instead of typing it from zero.
            .Value("Qt") = goArticoloCE.QtEsi
            .Value("QtEsi") = goArticoloCE.QtEsi
            .Value("DCheckEsi") = goArticoloCE.DCheckEsi
        End With

        ' Runs after TpLotto, YLotto and DScadenza are written so the helper sees the new
        ' article's lot data.
        m_PlusCe.ImpostaControlliLotto(GM)

        ' Focus jumps only when the article was fully read. It goes to the first of the six
        ' fields, in fixed order, whose state is "I" or "O". Example: if neither JUbiArt nor
        ' WmsUdc is "I" or "O" but StWmsPos is "O", focus goes to WmsPos. If none qualifies, it
        ' goes to Qt.
        If goArticoloCE.CompleteRead Then
            If CStr(m_RstApp.StJUbiArt) = "I" Or CStr(m_RstApp.StJUbiArt) = "O" Then
                FocusNextControl = "JUbiArt"
            ElseIf CStr(m_RstApp.StWmsUdc) = "I" Or CStr(m_RstApp.StWmsUdc) = "O" Then
                FocusNextControl = "WmsUdc"
            ElseIf CStr(m_RstApp.StWmsPos) = "I" Or CStr(m_RstApp.StWmsPos) = "O" Then
                FocusNextControl = "WmsPos"
            ElseIf CStr(m_RstApp.StScortaMin) = "I" Or CStr(m_RstApp.StScortaMin) = "O" Then
                FocusNextControl = "ScortaMin"
            ElseIf CStr(m_RstApp.StScortaMax) = "I" Or CStr(m_RstApp.StScortaMax) = "O" Then
                FocusNextControl = "ScortaMax"
            ElseIf CStr(m_RstApp.StScortaSic) = "I" Or CStr(m_RstApp.StScortaSic) = "O" Then
                FocusNextControl = "ScortaSic"
            Else
                FocusNextControl = "Qt"
            End If
        End If


    End Function

    ''' <summary>
    ''' Looks up the entered lot for the current article, depot and date. It overwrites DScadenza
    ''' and resets both Qt and QtEsi to that lot's quantity.
    ''' </summary>
    Private Function RicercaLotto() As GoMaskCE.GoMaskCE.eValidating
        Dim goLottoCE As New GoPlusCe.GoLottoCE(m_PlusCe)
        With goLottoCE
            .AppId = m_AppId
            .DEsi = GM.Value("DDoc")
            .JDep = GM.Value("JDep")
            .CaId = GM.Value("CaId")
            .VarId = GM.Value("VarId")
            .UmId = GM.Value("UmId")
            .YLottoKey = GM.Value("YLotto")
            .Ricerca()
        End With
        If goLottoCE.MsgBoxLotto Then Return GoMaskCE.GoMaskCE.eValidating.Cancel

        With GM
            .Value("YLotto") = goLottoCE.YLotto
            .Value("DScadenza") = goLottoCE.DScadenza
            .Value("Qt") = goLottoCE.QtEsi
            .Value("QtEsi") = goLottoCE.QtEsi
        End With
    End Function

    ''' <summary>
    ''' Same lot lookup as RicercaLotto but also keyed on the entered expiry; it only runs the two
    ''' message checks, which can cancel validation, and writes nothing back to the mask.
    ''' </summary>
    Private Function RicercaScadenza() As GoMaskCE.GoMaskCE.eValidating
        Dim goLottoCE As New GoPlusCe.GoLottoCE(m_PlusCe)
        With goLottoCE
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
        If goLottoCE.MsgBoxLotto Then Return GoMaskCE.GoMaskCE.eValidating.Cancel
        If goLottoCE.MsgBoxScadenza(GM) Then Return GoMaskCE.GoMaskCE.eValidating.Cancel

    End Function

End Class
