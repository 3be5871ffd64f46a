''' <summary>
''' Looks up an article by code or barcode and lets the operator edit its location, warehouse unit
''' and position, stock thresholds and up to three price-list prices. Setting AppId loads the
''' terminal application record into m_RstApp, and its per-field flags decide which controls show
''' and which updates run. New only wires the form and the GoMask GM to m_PlusCe, so AppId must be
''' set before the form is used. Validating "Ca" fills the mask through RicercaArticolo, and CmdOk
''' writes the article and each enabled price back through m_PlusCe, then clears the fields for the
''' next article.
''' </summary>
Public Class fpArtAna

#Region "Inizializzazione"

    ''' <summary>
    ''' Kept so that RicercaArticolo and RicercaDirettaArticolo can pass the same application id to
    ''' every article search.
    ''' </summary>
    Private m_AppId As Integer
    Private m_JTerminale As String
    ''' <summary>
    ''' One helper object serves every lookup, update and search for this form, and it is destroyed
    ''' when the form closes.
    ''' </summary>
    Private m_PlusCe As New GoPlusCe
    ''' <summary>
    ''' Filled by GetDataTerminaliApp. In its St* flags, "I" or "O" turns on the matching update in
    ''' GM_Click and "N" hides a price list and skips its lookup.
    ''' </summary>
    Private m_RstApp As GoPlusCe.TerminaliAppType

    Public WriteOnly Property AppId() As Integer
        Set(ByVal Value As Integer)
            m_AppId = Value

            ' The steps below read m_RstApp, so they must run after GetDataTerminaliApp has filled
            ' it. Defaults are written only after InitializeControls, or that reset would clear
            ' them.
            m_PlusCe.AppId = m_AppId
            m_PlusCe.GetDataTerminaliApp(m_AppId, m_RstApp)
            Me.Text = m_RstApp.DesMenu

            ' ricava i parametri della macchina
            m_JTerminale = m_RstApp.JTab

            ' modifica le label e le form vengono attivate e disattivate in base ai flag nelle proprieta.
            ImpostaControlli()

            ' resetta tutti i controlli sulla finestra e li posiziona predisponendoli per la gestione
            GM.InitializeControls()

            ' imposta i valori di default sulle form
            ImpostaValoriDefault()

            ' posiziona il focus sulla form del codice magazzino
            GM.Focus("Ca")
        End Set
    End Property

    ''' <summary>
    ''' Builds the designer controls, then hands the form and its mask to m_PlusCe.
    ''' </summary>
    Public Sub New()

        ' La chiamata è richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent()
        m_PlusCe.InitializeForm(Me)
        ' GM is created by InitializeComponent, so it can only be bound after that call.
        m_PlusCe.InitializeGoMask(Me, Me.GM)

    End Sub

    ''' <summary>
    ''' Runs when the form closes, whether from GM_Close or otherwise.
    ''' </summary>
    Private Sub fpStaEti_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

        ' Releases m_PlusCe, after which this form instance can no longer reach the data layer.
        m_PlusCe.Destroy()

    End Sub

#End Region

#Region "GoMask"

    ''' <summary>
    ''' Handles the mask buttons by name; names other than "CmdOk" and "CmdCancel" do nothing.
    ''' </summary>
    Private Sub GM_Click(ByVal Name As String) Handles GM.Click

        Select Case Name
            Case "CmdOk"
                ' A single AggiornaArticolo call sends all six editable article fields whenever
                ' any one of them is flagged "I" or "O". Fields with other flags are still sent
                ' with their current mask values, which are the ones RicercaArticolo loaded.
                If m_RstApp.StJUbiArt = "I" Or m_RstApp.StJUbiArt = "O" Or _
                   m_RstApp.StWmsUdc = "I" Or m_RstApp.StWmsUdc = "O" Or _
                   m_RstApp.StWmsPos = "I" Or m_RstApp.StWmsPos = "O" Or _
                   m_RstApp.StScortaMin = "I" Or m_RstApp.StScortaMin = "O" Or _
                   m_RstApp.StScortaMax = "I" Or m_RstApp.StScortaMax = "O" Or _
                   m_RstApp.StScortaSic = "I" Or m_RstApp.StScortaSic = "O" Then
                    m_PlusCe.AggiornaArticolo(GM.Value("CaId"), _
                                       GM.Value("JDep"), _
                                       GM.Value("JUbiArt"), _
                                       GM.Value("WmsUdc"), _
                                       GM.Value("WmsPos"), _
                                       GM.Value("ScortaMin"), _
                                       GM.Value("ScortaMax"), _
                                       GM.Value("ScortaSic"))
                End If

                ' Each price list is saved on its own for the currency and document date in the
                ' mask. For example, with only StJListino1 = "O", a single AggiornaPrezzo call
                ' writes PzListino1.
                If m_RstApp.StJListino1 = "I" Or m_RstApp.StJListino1 = "O" Then
                    m_PlusCe.AggiornaPrezzo(GM.Value("JValuta"), _
                                            GM.Value("JListino1"), _
                                            GM.Value("CaId"), _
                                            GM.Value("VarId"), _
                                            GM.Value("DDoc"), _
                                            GM.Value("PzListino1"))
                End If
                If m_RstApp.StJListino2 = "I" Or m_RstApp.StJListino2 = "O" Then
                    m_PlusCe.AggiornaPrezzo(GM.Value("JValuta"), _
                                            GM.Value("JListino2"), _
                                            GM.Value("CaId"), _
                                            GM.Value("VarId"), _
                                            GM.Value("DDoc"), _
                                            GM.Value("PzListino2"))
                End If
                If m_RstApp.StJListino3 = "I" Or m_RstApp.StJListino3 = "O" Then
                    m_PlusCe.AggiornaPrezzo(GM.Value("JValuta"), _
                                            GM.Value("JListino3"), _
                                            GM.Value("CaId"), _
                                            GM.Value("VarId"), _
                                            GM.Value("DDoc"), _
                                            GM.Value("PzListino3"))
                End If

                ' resetta tutti i controlli
                GM.ControlsReset("Ca", "ScortaSic")
                ' Each price field is passed as both the start and the end name, so it is reset by
                ' itself after the article range.
                GM.ControlsReset("PzListino1", "PzListino1")
                GM.ControlsReset("PzListino2", "PzListino2")
                GM.ControlsReset("PzListino3", "PzListino3")

                ' gestione record detail
                GM.SearchTableControls()

                ' focus alla prima label
                GM.Focus("Ca")
            ' Cancel only moves focus back to the code field, and values already entered stay in
            ' place.
            Case "CmdCancel"
                ' focus alla prima label
                GM.Focus("Ca")
        End Select

    End Sub

    Private Sub GM_Close() Handles GM.Close

        ' chiude la form
        Me.Close()

    End Sub

    ''' <summary>
    ''' The decimal count for each numeric field comes from m_PlusCe by type and value, so this form
    ''' keeps no formatting rules of its own.
    ''' </summary>
    Private Sub GM_GetNumberDecimals(ByVal Name As String, ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String, _
            ByRef NumberDecimals As Short) Handles GM.GetNumberDecimals

        NumberDecimals = m_PlusCe.GetNumberDecimals(NumberDecimalType, NumberDecimalValue)

    End Sub

    ''' <summary>
    ''' All ByRef values and Cancel are passed straight through, so whatever m_PlusCe sets flows
    ''' back to the mask.
    ''' </summary>
    Private Sub GM_SearchGrid(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, _
            ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, _
            ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean) Handles GM.SearchGrid

        m_PlusCe.SearchGrid(TableName, SearchKey, SearchDirect, ReturnField, Value, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, Cancel)

    End Sub

    ''' <summary>
    ''' Only the "Ca" field has a direct search. For any other field, Cancel is left as the mask
    ''' supplied it.
    ''' </summary>
    Private Sub GM_SearchingDirectGrid(ByVal Name As String, ByRef Cancel As Boolean) Handles GM.SearchingDirectGrid

        Select Case Name
            Case "Ca"
                Cancel = RicercaDirettaArticolo()
        End Select

    End Sub

    ''' <summary>
    ''' Resolves a description for a lookup field. Text and Cancel come back by reference from
    ''' m_PlusCe.
    ''' </summary>
    Private Sub GM_SearchTable(ByVal Name As String, ByVal TableName As String, ByVal ReturnField As String, _
                               ByVal Value1 As String, ByVal Value2 As String, ByVal Value3 As String, _
                               ByVal Value4 As String, ByVal Value5 As String, ByVal Value6 As String, _
                               ByRef Text As String, ByRef Cancel As Boolean) Handles GM.SearchTable

        m_PlusCe.SearchTable(TableName, ReturnField, Value1, Value2, Value3, Value4, Value5, Value6, Text, Cancel)

    End Sub

    Private Sub GM_Validating2(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As GoMaskCE.GoMaskCE.eValidating) Handles GM.Validating2

        Select Case Name
            Case "Ca"
                ' The returned eValidating is tested as a Boolean here. Validating is set to Cancel
                ' whenever that conversion gives True.
                If RicercaArticolo() Then Validating = GoMaskCE.GoMaskCE.eValidating.Cancel
        End Select

    End Sub

    ''' <summary>
    ''' Copies each St* flag onto the control state it governs. Each price-list code control is
    ''' hidden when its flag is "N", and its price field takes that flag as its state. The
    ''' description height is HtDesArt followed by "X", so a value of 3 gives "3X".
    ''' </summary>
    Private Sub ImpostaControlli()

        With GM

            .TextBarCodeSuffix() = CShort(m_PlusCe.BarCodeSuffix)
            .ControlHeight("DesArt") = m_RstApp.HtDesArt.ToString & "X"
            .State("Um") = m_RstApp.StUm
            .State("YLotto") = m_RstApp.StYLotto
            .State("DScadenza") = m_RstApp.StDScadenza
            .State("QtCartone") = m_RstApp.StQtCartone
            .State("QtCartoneAcq") = m_RstApp.StQtCartoneAcq
            .State("QtCartoneVen") = m_RstApp.StQtCartoneVen
            .State("JUbiArt") = m_RstApp.StJUbiArt
            .State("WmsUdc") = m_RstApp.StWmsUdc
            .State("WmsPos") = m_RstApp.StWmsPos
            .State("ScortaMin") = m_RstApp.StScortaMin
            .State("ScortaMax") = m_RstApp.StScortaMax
            .State("ScortaSic") = m_RstApp.StScortaSic
            .Visible("JListino1") = m_RstApp.StJListino1 <> "N"
            .State("PzListino1") = m_RstApp.StJListino1
            .Visible("JListino2") = m_RstApp.StJListino2 <> "N"
            .State("PzListino2") = m_RstApp.StJListino2
            .Visible("JListino3") = m_RstApp.StJListino3 <> "N"
            .State("PzListino3") = m_RstApp.StJListino3
        End With

    End Sub

    ''' <summary>
    ''' Loads the currency, warehouse and three price-list codes from the application record, dates
    ''' prices from m_PlusCe.DateNow and zeroes the three price fields. It then refreshes the
    ''' looked-up descriptions.
    ''' </summary>
    Private Sub ImpostaValoriDefault()

        With GM
            .Value("JValuta", True) = m_RstApp.JValuta
            .Value("JDep", True) = m_RstApp.JDep
            .Value("DDoc", True) = m_PlusCe.DateNow
            .Value("JListino1", True) = m_RstApp.JListino1
            .Value("PzListino1", True) = 0
            .Value("JListino2", True) = m_RstApp.JListino2
            .Value("PzListino2", True) = 0
            .Value("JListino3", True) = m_RstApp.JListino3
            .Value("PzListino3", True) = 0
        End With

        ' gestione record detail
        GM.SearchTableControls()

    End Sub

#Region "Ricerche"

    ''' <summary>
    ''' Searches for the article by barcode, using the current mask keys, and copies its data into
    ''' the mask. Then, for each price list not flagged "N", it looks up the price and loads it.
    ''' </summary>
    Private Function RicercaArticolo() As GoMaskCE.GoMaskCE.eValidating

        Dim Articolo As New GoPlusCe.GoArticoloCE(m_PlusCe)
        Dim Listino1 As GoPlusCe.GoListinoCE
        Dim Listino2 As GoPlusCe.GoListinoCE
        Dim Listino3 As GoPlusCe.GoListinoCE

        With Articolo
            .AppId = m_AppId
            .RicercaBarCode = True
            .JValuta = GM.Value("JValuta")
            .JDepKey = GM.Value("JDep")
            .CaIdKey = GM.Value("CaId")
            .VarIdKey = GM.Value("VarId")
            .UmIdKey = GM.Value("UmId")
            .CaKey = GM.Value("Ca")
            .YLottoKey = GM.Value("YLotto")
            .DScadenzaKey = GM.Value("DScadenza")
            .Ricerca()
        End With

        ' When the article search flags a message, the function returns Cancel before any mask
        ' value changes.
        If Articolo.MsgBoxArticolo Then Return GoMaskCE.GoMaskCE.eValidating.Cancel

        With GM
            .Value("CaId", True) = Articolo.CaId
            .Value("VarId", True) = Articolo.VarId
            .Value("UmId", True) = Articolo.UmId
            ' This is the only field written with False as the second argument, unlike the fields
            ' around it.
            .Value("Ca", False) = Articolo.Ca
            .Value("DesArt", True) = Articolo.DesArt
            .Value("Um", True) = Articolo.Um
            .Value("QtCartone", True) = Articolo.QtCartone
            .Value("QtCartoneAcq", True) = Articolo.QtCartoneAcq
            .Value("QtCartoneVen", True) = Articolo.QtCartoneVen
            .Value("JUbiArt", True) = Articolo.JUbiArt
            .Value("WmsUdc", True) = Articolo.WmsUdc
            .Value("WmsPos", True) = Articolo.WmsPos
            .Value("ScortaMin", True) = Articolo.ScortaMin
            .Value("ScortaMax", True) = Articolo.ScortaMax
            .Value("ScortaSic", True) = Articolo.ScortaSic
        End With

        ' The price lookups read CaId and VarId from the mask, so they must run after the article
        ' values above have been written.
        If m_RstApp.StJListino1 <> "N" Then
            Listino1 = New GoPlusCe.GoListinoCE(m_PlusCe)
            With Listino1
                .JValuta = GM.Value("JValuta")
                .JListino = GM.Value("JListino1")
                .CaId = GM.Value("CaId")
                .VarId = GM.Value("VarId")
                .DPrezzo = GM.Value("DDoc")
                .Ricerca()
            End With
            GM.Value("PzListino1", True) = Listino1.Pz
        End If

        If m_RstApp.StJListino2 <> "N" Then
            Listino2 = New GoPlusCe.GoListinoCE(m_PlusCe)
            With Listino2
                .JValuta = GM.Value("JValuta")
                .JListino = GM.Value("JListino2")
                .CaId = GM.Value("CaId")
                .VarId = GM.Value("VarId")
                .DPrezzo = GM.Value("DDoc")
                .Ricerca()
            End With
            GM.Value("PzListino2", True) = Listino2.Pz
        End If

        If m_RstApp.StJListino3 <> "N" Then
            Listino3 = New GoPlusCe.GoListinoCE(m_PlusCe)
            With Listino3
                .JValuta = GM.Value("JValuta")
                .JListino = GM.Value("JListino3")
                .CaId = GM.Value("CaId")
                .VarId = GM.Value("VarId")
                .DPrezzo = GM.Value("DDoc")
                .Ricerca()
            End With
            GM.Value("PzListino3", True) = Listino3.Pz
        End If

        ' gestione record detail
        GM.SearchTableControls()

        ' Reached only when the article search raised no message.
        Return GoMaskCE.GoMaskCE.eValidating.Ok

    End Function

    ''' <summary>
    ''' Searches only by the typed code or barcode, with no warehouse, lot or expiry keys. It
    ''' returns True exactly when the article found has a nonzero CaId.
    ''' </summary>
    Private Function RicercaDirettaArticolo()

        Dim Articolo As New GoPlusCe.GoArticoloCE(m_PlusCe)

        With Articolo
            .AppId = m_AppId
            .RicercaBarCode = True
            .CaKey = GM.Value("Ca")
            .Ricerca()
        End With

        Return (Articolo.CaId <> 0)

    End Function
#End Region

#End Region

End Class
