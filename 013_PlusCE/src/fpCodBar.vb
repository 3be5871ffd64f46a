' The form lets an operator scan or type a barcode, look up the matching article, edit its
' locations, stock thresholds and net price, then save the changes and optionally print labels.
' Setting AppId loads the terminal-app record m_RstApp. Its St* values set each field's state and
' its defaults prefill the GM mask, so the property must be set before the form is used.
' Validating BarCode or Ca fills the mask from a GoArticoloCE lookup, and CmdOk writes the
' barcode, article and price before resetting for the next scan. Search, decimal and close events
' from GM are forwarded to the shared m_PlusCe helper, which is destroyed when the form closes.
Imports System.Data.SqlClient

Public Class fpCodBar

    Dim m_AppId As Integer
    Dim m_JTerminale As String
    ''' <summary>
    ''' Shared helper that every handler uses for the connection, lookups, updates and label
    ''' printing.
    ''' </summary>
    Dim m_PlusCe As New GoPlusCe
    ''' <summary>
    ''' Terminal-app record filled by the AppId setter; its St* values decide both the field states
    ''' and which updates CmdOk performs.
    ''' </summary>
    Dim m_RstApp As GoPlusCe.TerminaliAppType

    Public Sub New()

        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent
        m_PlusCe.InitializeForm(Me)

        ' Both initializers run after InitializeComponent, because GM and the form's controls
        ' exist only once it has returned.
        m_PlusCe.InitializeGoMask(Me, GM)


    End Sub


    ''' <summary>
    ''' Configures the form in a fixed order: load the record, set the title, apply the field
    ''' states, initialize the controls, prefill the defaults, then focus BarCode.
    ''' </summary>
    Public WriteOnly Property AppId() As Integer
        Set(ByVal value As Integer)

            m_AppId = value

            m_PlusCe.AppId = m_AppId
            m_PlusCe.GetDataTerminaliApp(m_AppId, m_RstApp)
            Me.Text = m_RstApp.DesMenu

            m_JTerminale = m_RstApp.JTab

            ' Field states are assigned before GM.InitializeControls, and default values only
            ' after it.
            ImpostaControlli()

            GM.InitializeControls()

            ImpostaValoriDefault()

            GM.Focus("BarCode")

        End Set
    End Property

    Private Sub GM_Click(ByVal Name As String) Handles GM.Click

        Select Case Name
            Case "CmdOk"

                ' The barcode link is written only when a barcode was entered; the updates below
                ' still run without one.
                If GM.Value("BarCode") <> "" Then
                    CodificaBarCode()
                End If

                ' The article update runs if any one of the six location or stock fields has state
                ' "I" or "O". For example, StScortaMin = "O" alone is enough, even when the other
                ' five flags have some other value.
                If m_RstApp.StJUbiArt = "I" Or m_RstApp.StJUbiArt = "O" Or _
                    m_RstApp.StWmsUdc = "I" Or m_RstApp.StWmsUdc = "O" Or _
                    m_RstApp.StWmsPos = "I" Or m_RstApp.StWmsPos = "O" Or _
                    m_RstApp.StScortaMin = "I" Or m_RstApp.StScortaMin = "O" Or _
                    m_RstApp.StScortaMax = "I" Or m_RstApp.StScortaMax = "O" Or _
                    m_RstApp.StScortaSic = "I" Or m_RstApp.StScortaSic = "O" Then
                    m_PlusCe.AggiornaArticolo(GM.Value("CaId"), GM.Value("JDep"), _
                            GM.Value("JUbiArt"), GM.Value("WmsUdc"), GM.Value("WmsPos"), _
                            GM.Value("ScortaMin"), GM.Value("ScortaMax"), GM.Value("ScortaSic"))
                End If


                ' The price is saved only when PzNetto has state "I" or "O", keyed by currency,
                ' price list, article, variant and document date.
                If m_RstApp.StPzNetto = "I" Or m_RstApp.StPzNetto = "O" Then
                    m_PlusCe.AggiornaPrezzo(GM.Value("JValuta"), GM.Value("JListino"), GM.Value("CaId"), _
                                        GM.Value("VarId"), GM.Value("DDoc"), GM.Value("PzNetto"))
                End If

                ' The label count is tested as a Boolean, so a count of 0 skips printing and any
                ' other count is passed on to StampaEtichetta.
                If GM.Value("NEtichette") Then
                    m_PlusCe.StampaEtichetta(m_AppId, GM.Value("CaId"), GM.Value("NEtichette"))
                End If

                ' After saving, the scanned fields are reset, lookup descriptions are refreshed
                ' and focus returns to BarCode, ready for the next scan.
                GM.ControlsReset("BarCode", "NEtichette")
                GM.SearchTableControls()
                GM.Focus("BarCode")


            Case "CmdCancel"
                ' Cancel does not close the form; it only moves focus back to the article code.
                GM.Focus("Ca")

        End Select

    End Sub

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    Private Sub GM_GetNumberDecimals(ByVal Name As String, ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String, ByRef NumberDecimals As Short) Handles GM.GetNumberDecimals
        NumberDecimals = m_PlusCe.GetNumberDecimals(NumberDecimalType, NumberDecimalValue)
    End Sub

    Private Sub GM_SearchGrid(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean) Handles GM.SearchGrid
        m_PlusCe.SearchGrid(TableName, SearchKey, SearchDirect, ReturnField, Value, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, Cancel)
    End Sub

    ''' <summary>
    ''' A direct grid search on Ca is cancelled when RicercaDirettaArticolo returns True: either no
    ''' CaBarCode is pending, or the typed code resolves to an article.
    ''' </summary>
    Private Sub GM_SearchingDirectGrid(ByVal Name As String, ByRef Cancel As Boolean) Handles GM.SearchingDirectGrid
        Select Case Name

            Case "Ca"
                Cancel = RicercaDirettaArticolo()

        End Select
    End Sub

    Private Sub GM_SearchTable(ByVal Name As String, ByVal TableName As String, ByVal ReturnField As String, ByVal Value1 As String, ByVal Value2 As String, ByVal Value3 As String, ByVal Value4 As String, ByVal Value5 As String, ByVal Value6 As String, ByRef Text As String, ByRef Cancel As Boolean) Handles GM.SearchTable
        m_PlusCe.SearchTable(TableName, ReturnField, Value1, Value2, Value3, Value4, Value5, Value6, Text, Cancel)
    End Sub

    ''' <summary>
    ''' Routes field validation to the two lookups; the enum value they return becomes the
    ''' validation outcome.
    ''' </summary>
    Private Sub GM_Validating2(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As GoMaskCE.GoMaskCE.eValidating) Handles GM.Validating2

        Select Case Name

            Case "BarCode"
                Validating = RicercaBarCode()

            Case "Ca"
                Validating = RicercaArticolo()

        End Select
    End Sub

    Private Sub GM_KeyEscape(ByVal Name As String, ByRef FocusNextControl As String, ByRef Cancel As Boolean) Handles GM.KeyEscape
        Select Case Name

            Case "Ca"

                ' Escape on the article code clears the fields from Ca to PzNetto and sends the
                ' operator back to scanning.
                GM.ControlsReset("Ca", "PzNetto")
                FocusNextControl = "BarCode"
        End Select
    End Sub


    Private Sub fpCodBar_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Releases the helper when the form closes, so m_PlusCe must not be used after this event.
        m_PlusCe.Destroy()
    End Sub

    Private Sub ImpostaControlli()

        With GM
            ' The helper's barcode suffix is converted to Int16 before it is given to the mask.
            .TextBarCodeSuffix("") = Convert.ToInt16(m_PlusCe.BarCodeSuffix)

            .State("DDoc") = m_RstApp.StDDoc
            .State("IdBarCode") = m_RstApp.StIdBarCode
            .State("BarCode") = m_RstApp.StBarCode
            .State("CaBarCode") = m_RstApp.StCaBarCode
            .State("YLotto") = m_RstApp.StYLotto
            .State("DScadenza") = m_RstApp.StDScadenza
            .State("QtCartoneBarCode") = m_RstApp.StQtCartoneBarCode
            .State("Um") = m_RstApp.StUm
            .State("QtCartone") = m_RstApp.StQtCartone
            .State("QtCartoneAcq") = m_RstApp.StQtCartoneAcq
            .State("QtCartoneVen") = m_RstApp.StQtCartoneVen
            .State("JUbiArt") = m_RstApp.StJUbiArt
            .State("WmsUdc") = m_RstApp.StWmsUdc
            .State("WmsPos") = m_RstApp.StWmsPos
            .State("ScortaMin") = m_RstApp.StScortaMin
            .State("ScortaMax") = m_RstApp.StScortaMax
            .State("ScortaSic") = m_RstApp.StScortaSic
            .State("PzNetto") = m_RstApp.StPzNetto
            .State("NEtichette") = m_RstApp.StNEtichette
            ' The height is the record's number followed by "X". For example, HtDesArt = 3 gives
            ' "3X".
            .ControlHeight("DesArt") = m_RstApp.HtDesArt.ToString & "X"


        End With
    End Sub

    ''' <summary>
    ''' Prefills the depot, currency, price list, barcode type and today's date, then refreshes
    ''' lookup descriptions for those values.
    ''' </summary>
    Private Sub ImpostaValoriDefault()
        With GM
            .Value("JDep") = m_RstApp.JDep
            .Value("JValuta") = m_RstApp.JValuta
            .Value("JListino") = m_RstApp.JListino
            .Value("DDoc") = m_PlusCe.DateNow
            .Value("IdBarCode") = m_RstApp.IdBarCode
        End With
        GM.SearchTableControls()
    End Sub


    ''' <summary>
    ''' Looks up the article by the scanned code, using the depot and any article, variant and unit
    ''' already in the mask as keys. No value is ever assigned to the result, so validation always
    ''' receives the enum's zero value. An empty barcode exits at once and leaves the mask
    ''' unchanged.
    ''' </summary>
    Private Function RicercaBarCode() As GoMaskCE.GoMaskCE.eValidating

        If GM.Value("BarCode") = "" Then Exit Function

        Dim m_RstArt As New GoPlusCe.GoArticoloCE(m_PlusCe)

        With m_RstArt
            .AppId = m_AppId
            .RicercaBarCode = True

            .JValuta = GM.Value("JValuta")
            .JListino = GM.Value("JListino")
            .DPrezzo = GM.Value("DDoc")

            .IdBarCodeKey = GM.Value("IdBarCode")
            .JDepKey = GM.Value("JDep")
            .CaIdKey = GM.Value("CaId")
            .VarIdKey = GM.Value("VarId")
            .UmIdKey = GM.Value("UmId")
            ' The scanned text is passed as the article key while RicercaBarCode is True.
            .CaKey = GM.Value("BarCode")

            .Ricerca()

        End With

        With GM
            .Value("CaBarCode") = m_RstArt.CaBarCode
            .Value("YLotto") = m_RstArt.YLotto
            .Value("DScadenza") = m_RstArt.DScadenza
            .Value("QtCartoneBarCode") = m_RstArt.QtCartoneBarCode

            .Value("CaId") = m_RstArt.CaId
            .Value("VarId") = m_RstArt.VarId
            .Value("UmId") = m_RstArt.UmId
            .Value("TpLotto") = m_RstArt.TpLotto

            .Value("Ca", False) = m_RstArt.Ca
            .Value("DesArt") = m_RstArt.DesArt
            .Value("Um") = m_RstArt.Um
            .Value("QtCartone") = m_RstArt.QtCartone
            .Value("QtCartoneAcq") = m_RstArt.QtCartoneAcq
            .Value("QtCartoneVen") = m_RstArt.QtCartoneVen
            .Value("JUbiArt") = m_RstArt.JUbiArt
            .Value("WmsUdc") = m_RstArt.WmsUdc
            .Value("WmsPos") = m_RstArt.WmsPos
            .Value("ScortaMin") = m_RstArt.ScortaMin
            .Value("ScortaMax") = m_RstArt.ScortaMax
            .Value("ScortaSic") = m_RstArt.ScortaSic
            .Value("PzNetto") = m_RstArt.PzNetto

            ' The label count is reset to the app default on every lookup, not taken from the
            ' article.
            .Value("NEtichette") = m_RstApp.NEtichette

        End With

        ' Lot controls are adjusted only after TpLotto and the lot fields have been filled.
        m_PlusCe.ImpostaControlliLotto(GM)

        GM.SearchTableControls()

    End Function

    ''' <summary>
    ''' Looks up the article by the typed code; RicercaBarCode follows the app's ReadBarCode
    ''' setting.
    ''' </summary>
    Private Function RicercaArticolo() As GoMaskCE.GoMaskCE.eValidating

        Dim m_RstArt As New GoPlusCe.GoArticoloCE(m_PlusCe)

        With m_RstArt
            .AppId = m_AppId
            .RicercaBarCode = m_RstApp.ReadBarCode

            .JValuta = GM.Value("JValuta")
            .JListino = GM.Value("JListino")
            .DPrezzo = GM.Value("DDoc")

            .JDepKey = GM.Value("JDep")
            .CaKey = GM.Value("Ca")

            .Ricerca()

        End With

        ' When MsgBoxArticolo reports a problem, validation returns 3 and the mask keeps its
        ' previous article values. Otherwise the function returns the enum's zero value.
        If m_RstArt.MsgBoxArticolo() Then
            Return 3
        End If

        With GM
            .Value("CaId") = m_RstArt.CaId
            .Value("VarId") = m_RstArt.VarId

            .Value("Ca", False) = m_RstArt.Ca
            .Value("DesArt") = m_RstArt.DesArt
            .Value("Um") = m_RstArt.Um
            .Value("QtCartone") = m_RstArt.QtCartone
            .Value("QtCartoneAcq") = m_RstArt.QtCartoneAcq
            .Value("QtCartoneVen") = m_RstArt.QtCartoneVen
            .Value("JUbiArt") = m_RstArt.JUbiArt
            .Value("WmsUdc") = m_RstArt.WmsUdc
            .Value("WmsPos") = m_RstArt.WmsPos
            .Value("ScortaMin") = m_RstArt.ScortaMin
            .Value("ScortaMax") = m_RstArt.ScortaMax
            .Value("ScortaSic") = m_RstArt.ScortaSic
            .Value("PzNetto") = m_RstArt.PzNetto

            .Value("NEtichette") = m_RstApp.NEtichette

        End With

        GM.SearchTableControls()


    End Function

    ''' <summary>
    ''' Returns True right away when no CaBarCode is pending. Otherwise it returns whether a lookup
    ''' by Ca found a non-zero CaId.
    ''' </summary>
    Private Function RicercaDirettaArticolo()

        If GM.Value("CaBarCode") = "" Then Return True

        Dim m_RstArt As New GoPlusCe.GoArticoloCE(m_PlusCe)

        With m_RstArt
            .AppId = m_AppId
            .RicercaBarCode = m_RstApp.ReadBarCode

            .CaKey = GM.Value("Ca")

            .Ricerca()

        End With

        Return m_RstArt.CaId <> 0

    End Function

    ''' <summary>
    ''' Sends the article, unit, barcode type, barcode and the three carton quantities to the stored
    ''' procedure through the helper's connection. The Using block disposes the command even if
    ''' execution throws.
    ''' </summary>
    Private Sub CodificaBarCode()
        Using cmd As SqlCommand = New SqlCommand("sp_WinCe_CodificaBarCode", m_PlusCe.Connection)

            With cmd
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@AppId", SqlDbType.Int)
                .Parameters("@AppId").Direction = ParameterDirection.Input
                .Parameters("@AppId").Value = m_AppId

                .Parameters.Add("@CaId", SqlDbType.Int)
                .Parameters("@CaId").Direction = ParameterDirection.Input
                .Parameters("@CaId").Value = GM.Value("CaId")

                .Parameters.Add("@Um", SqlDbType.VarChar, 3)
                .Parameters("@Um").Direction = ParameterDirection.Input
                .Parameters("@Um").Value = GM.Value("Um")

                .Parameters.Add("@IdBarCode", SqlDbType.VarChar, 4)
                .Parameters("@IdBarCode").Direction = ParameterDirection.Input
                ' Barcode type and barcode are trimmed before being sent, so surrounding spaces
                ' from the mask are not stored.
                .Parameters("@IdBarCode").Value = GM.Value("IdBarCode").ToString.Trim

                .Parameters.Add("@CaBarCode", SqlDbType.VarChar, 30)
                .Parameters("@CaBarCode").Direction = ParameterDirection.Input
                .Parameters("@CaBarCode").Value = GM.Value("CaBarCode").ToString.Trim

                .Parameters.Add("@QtCartone", SqlDbType.Decimal)
                .Parameters("@QtCartone").Direction = ParameterDirection.Input
                ' The carton quantities are sent with precision 18 and scale 5, allowing up to
                ' five decimal places.
                .Parameters("@QtCartone").Precision = 18
                .Parameters("@QtCartone").Scale = 5
                .Parameters("@QtCartone").Value = GM.Value("QtCartone")

                .Parameters.Add("@QtCartoneAcq", SqlDbType.Decimal)
                .Parameters("@QtCartoneAcq").Direction = ParameterDirection.Input
                .Parameters("@QtCartoneAcq").Precision = 18
                .Parameters("@QtCartoneAcq").Scale = 5
                .Parameters("@QtCartoneAcq").Value = GM.Value("QtCartoneAcq")

                .Parameters.Add("@QtCartoneVen", SqlDbType.Decimal)
                .Parameters("@QtCartoneVen").Direction = ParameterDirection.Input
                .Parameters("@QtCartoneVen").Precision = 18
                .Parameters("@QtCartoneVen").Scale = 5
                .Parameters("@QtCartoneVen").Value = GM.Value("QtCartoneVen")

                m_PlusCe.ExecuteNonQuery(cmd)

            End With

        End Using

    End Sub

End Class
