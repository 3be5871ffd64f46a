''' <summary>
''' Runs a data-entry form built on GM for one TerminaliApp row: a code typed into "Ca" is looked up
''' through GoArticoloCE and the results fill the other fields. The constructor prepares m_PlusCe
''' with the form and GM, but nothing is loaded until AppId is set; that setter reads the row into
''' m_RstApp and uses its St fields as field states and its J fields as defaults. On CmdOk those
''' same St values decide whether the item fields and the price are written back through m_PlusCe,
''' labels are printed when NEtichette is non-zero, and the fields are reset for the next entry.
''' Closing the form calls m_PlusCe.Destroy.
''' </summary>
Public Class fpStaEti

    Private m_AppId As Integer
    Private m_JTerminale As String
    Private m_PlusCe As New GoPlusCe
    ''' <summary>
    ''' Filled only inside the AppId setter; ImpostaControlli, ImpostaValoriDefault, the CmdOk
    ''' branch and RicercaArticolo all read from it.
    ''' </summary>
    Private m_RstApp As GoPlusCe.TerminaliAppType

    Public Sub New()

        '---------------------------------
        ' Inizializzazione
        '---------------------------------
        InitializeComponent()
        m_PlusCe.InitializeForm(Me)
        m_PlusCe.InitializeGoMask(Me, GM)

    End Sub

    ''' <summary>
    ''' Write-only and doing all the loading: setting it hands the id to m_PlusCe, loads the row,
    ''' titles the form with DesMenu, then configures GM, initializes it, fills defaults and focuses
    ''' "Ca".
    ''' </summary>
    Public WriteOnly Property AppId() As Integer
        Set(ByVal Value As Integer)

            '---------------------------------
            ' Imposta le proprietà
            '---------------------------------
            m_AppId = Value

            '---------------------------------
            ' Carica la riga TerminaliApp
            '---------------------------------
            m_PlusCe.AppId = m_AppId
            ' m_RstApp is given to GetDataTerminaliApp and then read for DesMenu and JTab in the
            ' next lines.
            m_PlusCe.GetDataTerminaliApp(m_AppId, m_RstApp)
            Me.Text = m_RstApp.DesMenu
            m_JTerminale = m_RstApp.JTab

            '---------------------------------
            ' Impostazione Gomask
            '---------------------------------
            ImpostaControlli()
            ' Field states, barcode suffix and the DesArt height are set by ImpostaControlli
            ' before this call; default values are written only after it.
            GM.InitializeControls()

            '---------------------------------
            ' Imposta Valori di default
            '---------------------------------
            ImpostaValoriDefault()
            GM.Focus("Ca")

        End Set
    End Property

    Private Sub fpStaEti_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        m_PlusCe.Destroy()
    End Sub

    Private Sub GM_Click(ByVal Name As String) Handles GM.Click

        Select Case Name

            Case "CmdOk"

                '------------------------------------
                ' Salva Dati
                '------------------------------------

                If m_RstApp.StJUbiArt = "I" Or m_RstApp.StJUbiArt = "O" Or
                   m_RstApp.StWmsUdc = "I" Or m_RstApp.StWmsUdc = "O" Or
                   m_RstApp.StWmsPos = "I" Or m_RstApp.StWmsPos = "O" Or
                   m_RstApp.StScortaMin = "I" Or m_RstApp.StScortaMin = "O" Or
                   m_RstApp.StScortaMax = "I" Or m_RstApp.StScortaMax = "O" Or
                   m_RstApp.StScortaSic = "I" Or m_RstApp.StScortaSic = "O" Then
                    ' Runs when any of JUbiArt, WmsUdc, WmsPos, ScortaMin, ScortaMax or ScortaSic
                    ' has state "I" or "O", the same values given to GM.State in ImpostaControlli;
                    ' all eight values are sent together even when only one field qualifies.
                    m_PlusCe.AggiornaArticolo(GM.Value("CaId"), GM.Value("JDep"),
                                              GM.Value("JUbiArt"), GM.Value("WmsUdc"),
                                              GM.Value("WmsPos"), GM.Value("ScortaMin"),
                                              GM.Value("ScortaMax"), GM.Value("ScortaSic"))
                End If

                If m_RstApp.StPzNetto = "I" Or m_RstApp.StPzNetto = "O" Then
                    ' Only the PzNetto state governs this call; DDoc is passed along with JValuta,
                    ' JListino, CaId and VarId.
                    m_PlusCe.AggiornaPrezzo(GM.Value("JValuta"), GM.Value("JListino"), _
                                            GM.Value("CaId"), GM.Value("VarId"), _
                                            GM.Value("DDoc"), GM.Value("PzNetto"))
                End If

                ' The value is tested as a condition, so a count of zero skips printing; CShort
                ' then converts it to Short for StampaEtichetta.
                If GM.Value("NEtichette") Then
                    m_PlusCe.StampaEtichetta(m_AppId, GM.Value("CaId"), _
                                             CShort(GM.Value("NEtichette")))
                End If

                '------------------------------------
                ' Resetta Controlli
                '------------------------------------
                GM.ControlsReset("Ca", "NEtichette")
                ' After the reset, SearchTableControls refreshes the dependent fields and focus
                ' returns to "Ca", ready for the next code.
                GM.SearchTableControls()
                GM.Focus("Ca")

            Case "CmdCancel"
                ' CmdCancel resets nothing; it only moves focus back to "Ca".
                GM.Focus("Ca")
        End Select


    End Sub

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    Private Sub GM_GetNumberDecimals(ByVal Name As String, ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String, ByRef NumberDecimals As Short) Handles GM.GetNumberDecimals
        ' The field Name is ignored: the number of decimals depends only on the type and value
        ' passed to m_PlusCe.GetNumberDecimals.
        NumberDecimals = m_PlusCe.GetNumberDecimals(NumberDecimalType, NumberDecimalValue)
    End Sub

    Private Sub GM_SearchGrid(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean) Handles GM.SearchGrid
        ' Every search argument and result slot, including Cancel, is handed on to
        ' m_PlusCe.SearchGrid; Name is not used.
        m_PlusCe.SearchGrid(TableName, SearchKey, SearchDirect, ReturnField, Value, Value1, _
                            Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, Cancel)
    End Sub

    Private Sub GM_SearchingDirectGrid(ByVal Name As String, ByRef Cancel As Boolean) Handles GM.SearchingDirectGrid
        Select Case Name
            ' Only "Ca" is handled; Cancel receives RicercaDirettaArticolo's result, which is True
            ' when the search found a non-zero CaId.
            Case "Ca" : Cancel = RicercaDirettaArticolo()
        End Select
    End Sub

    Private Sub GM_SearchTable(ByVal Name As String, ByVal TableName As String, ByVal ReturnField As String, ByVal Value1 As String, ByVal Value2 As String, ByVal Value3 As String, ByVal Value4 As String, ByVal Value5 As String, ByVal Value6 As String, ByRef Text As String, ByRef Cancel As Boolean) Handles GM.SearchTable
        ' Forwards the lookup to m_PlusCe.SearchTable, with Text and Cancel as its result slots.
        m_PlusCe.SearchTable(TableName, ReturnField, Value1, Value2, Value3, Value4, Value5, Value6, Text, Cancel)
    End Sub

    Private Sub GM_Validating2(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As GoMaskCE.GoMaskCE.eValidating) Handles GM.Validating2

        Select Case Name
            ' RicercaArticolo's enumeration result is used as a Boolean, so validation of "Ca" is
            ' cancelled whenever that result converts to True.
            Case "Ca" : If RicercaArticolo() Then Validating = GoMaskCE.GoMaskCE.eValidating.Cancel
        End Select

    End Sub

    Private Sub ImpostaControlli()

        With GM

            '--------------------------------------------------------
            ' Suffisso per la decodifica dal lettore ottico
            '--------------------------------------------------------
            .TextBarCodeSuffix = Convert.ToInt16(m_PlusCe.BarCodeSuffix)

            '--------------------------------------------------------
            ' Imposta lo "Stato" dei campi 
            '--------------------------------------------------------
            .State("DDoc") = m_RstApp.StDDoc
            .State("Um") = m_RstApp.StUm
            .State("JUbiArt") = m_RstApp.StJUbiArt
            .State("WmsUdc") = m_RstApp.StWmsUdc
            .State("WmsPos") = m_RstApp.StWmsPos
            .State("ScortaMin") = m_RstApp.StScortaMin
            .State("ScortaMax") = m_RstApp.StScortaMax
            .State("ScortaSic") = m_RstApp.StScortaSic
            .State("PzNetto") = m_RstApp.StPzNetto

            '----------------------------------------------------------
            ' Imposta la ControlHeight del campi Lookup
            '----------------------------------------------------------
            .ControlHeight("DesArt") = String.Concat(m_RstApp.HtDesArt.ToString, "X")

        End With

    End Sub

    Private Sub ImpostaValoriDefault()

        With GM
            ' JDep, JValuta and JListino come from the row and DDoc from m_PlusCe.DateNow; these
            ' are also the values RicercaArticolo later reads for price and JDep lookups.
            .Value("JDep") = m_RstApp.JDep
            .Value("JValuta") = m_RstApp.JValuta
            .Value("JListino") = m_RstApp.JListino
            .Value("DDoc") = m_PlusCe.DateNow
        End With

        GM.SearchTableControls()

    End Sub

    ''' <summary>
    ''' Full search on the current "Ca" value in barcode mode, with JValuta, JListino, DDoc and JDep
    ''' as price and JDep keys; on success every result field is copied into GM and NEtichette goes
    ''' back to the row's default count.
    ''' </summary>
    Private Function RicercaArticolo() As GoMaskCE.GoMaskCE.eValidating

        '---------------------------
        ' Ricerca Articolo
        '---------------------------
        Dim GoArticolo As New GoPlusCe.GoArticoloCE(m_PlusCe)
        With GoArticolo
            .AppId = m_AppId
            .RicercaBarCode = True
            .JValuta = GM.Value("JValuta")
            .JListino = GM.Value("JListino")
            .DPrezzo = GM.Value("DDoc")
            .JDepKey = GM.Value("JDep")
            .CaKey = GM.Value("Ca")
            .Ricerca()
        End With

        '---------------------------
        ' Articolo non trovato 
        '---------------------------
        If GoArticolo.MsgBoxArticolo Then Return GoMaskCE.GoMaskCE.eValidating.Cancel

        '---------------------------
        ' Carica i  valori
        '---------------------------
        With GM
            .Value("CaId") = GoArticolo.CaId
            .Value("VarId") = GoArticolo.VarId
            .Value("Ca", False) = GoArticolo.Ca
            .Value("DesArt") = GoArticolo.DesArt
            .Value("Um") = GoArticolo.Um
            .Value("JUbiArt") = GoArticolo.JUbiArt
            .Value("WmsUdc") = GoArticolo.WmsUdc
            .Value("WmsPos") = GoArticolo.WmsPos
            .Value("ScortaMin") = GoArticolo.ScortaMin
            .Value("ScortaMax") = GoArticolo.ScortaMax
            .Value("ScortaSic") = GoArticolo.ScortaSic
            .Value("PzNetto") = GoArticolo.PzNetto
            .Value("NEtichette") = m_RstApp.NEtichette
        End With

        ' Refreshes the dependent fields once the new values are in place.
        GM.SearchTableControls()

    End Function

    ''' <summary>
    ''' Lighter search with only AppId, barcode mode and the "Ca" value, without price keys; it
    ''' fills no field and only reports whether a CaId was found.
    ''' </summary>
    Private Function RicercaDirettaArticolo()

        '---------------------------
        ' Ricerca Articolo
        '---------------------------
        Dim GoArticolo As New GoPlusCe.GoArticoloCE(m_PlusCe)
        With GoArticolo
            .AppId = m_AppId
            .RicercaBarCode = True
            .CaKey = GM.Value("Ca")
            .Ricerca()
        End With

        Return (GoArticolo.CaId <> 0)

    End Function

End Class
