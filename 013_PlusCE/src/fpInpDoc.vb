' A document-entry form whose fields live in a GoMaskCE control laid out by fpInpDoc.xml, with
' header ("Tes"), row ("Rig") and "Tra" pages. The form handles the control's events (clicks,
' function keys, two validation passes, searches, grid binding, closing) and passes lookups and
' data access to a GoPlusCe helper. Setting AppId is the required start: it loads the terminal
' application record into m_RstApp, derives the multiple-order flags, builds the controls and
' picks the first focus. Lookups fill the shared records m_RstApp, m_RstSeq and m_RstCma, which
' later validations read. Closing runs GM.ClosingValidating, then GM_Closing's exit check, and
' finally destroys the helper.
Imports GomaskCE

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class fpInpDoc
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only on an explicit Dispose (disposing True); the base call runs
        ' in both cases.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    ' NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    ' Può essere modificata in Progettazione Windows Form.  
    ' Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GM = New GoMaskCE.GoMaskCE
        Me.SuspendLayout()
        '
        'GM
        '
        Me.GM.FileDef = "fpInpDoc.xml"
        Me.GM.Location = New System.Drawing.Point(0, 0)
        Me.GM.Name = "GM"
        Me.GM.Size = New System.Drawing.Size(240, 266)
        Me.GM.TabIndex = 0
        '
        'fpInpDoc
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.ControlBox = False
        Me.Controls.Add(Me.GM)
        Me.KeyPreview = True
        Me.MinimizeBox = False
        Me.Name = "fpInpDoc"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' WithEvents is what lets the GM_* handlers below attach to this control through their Handles
    ''' clauses.
    ''' </summary>
    Friend WithEvents GM As GoMaskCE.GoMaskCE

    ''' <summary>
    ''' Filled from the helper's GetHostId when AppId is set.
    ''' </summary>
    Private m_HostId As String

    Private m_AppId As Integer
    Private m_JTerminale As String
    ''' <summary>
    ''' True when the application's StYDocRifRiga is "S" or "R"; m_SelMulOrdRag below is True only
    ''' for "R". So "R" sets both, "S" sets only this one, and any other value leaves both False.
    ''' </summary>
    Private m_SelMulOrd As Boolean
    Private m_SelMulOrdRag As Boolean
    Private m_RecapitoContoDest As Boolean

    Private m_CaBackColor As Color
    ''' <summary>
    ''' Created with the form, initialized in New and destroyed in fpInpDoc_Closed, so it must not
    ''' be used after the form has closed.
    ''' </summary>
    Private m_PlusCe As New GoPlusCe

    ''' <summary>
    ''' Filled ByRef by GetDataTerminaliApp when AppId is set; its flags (InsCaRem, StYDocRif,
    ''' YDocEquRif, JTab) steer the validations.
    ''' </summary>
    Private m_RstApp As GoPlusCe.TerminaliAppType
    ''' <summary>
    ''' Read by GetCauMaga as the first layer of deposit and account defaults, beneath the causal's
    ''' values.
    ''' </summary>
    Private m_RstSeq As GoPlusCe.SequenzeType
    ''' <summary>
    ''' Filled ByRef by GetDataCauMagazzino in GetCauMaga; ReadCommessaTrp decides whether negative
    ''' job numbers pass.
    ''' </summary>
    Private m_RstCma As GoPlusCe.CauMagazzinoType

    ''' <summary>
    ''' InitializeComponent has to run first, because InitializeGoMask receives GM and GM is created
    ''' there.
    ''' </summary>
    Sub New()

        ' chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent
        m_PlusCe.InitializeForm(Me)
        m_PlusCe.InitializeGoMask(Me, GM)
    End Sub


    ''' <summary>
    ''' The form is not ready until this is set. The order matters: the application record is loaded
    ''' before the flags that read it, ImpostaControlli runs before GM.InitializeControls, and
    ''' defaults are applied before the first focus.
    ''' </summary>
    Public WriteOnly Property AppId() As Integer
        Set(ByVal Value As Integer)
            m_AppId = Value
            m_PlusCe.AppId = m_AppId
            m_PlusCe.GetDataTerminaliApp(m_AppId, m_RstApp)

            m_HostId = m_PlusCe.GetHostId()

            m_JTerminale = m_RstApp.JTab

            m_SelMulOrd = m_RstApp.StYDocRifRiga = "S" Or m_RstApp.StYDocRifRiga = "R"
            m_SelMulOrdRag = m_RstApp.StYDocRifRiga = "R"

            ImpostaControlli()
            GM.InitializeControls()

            ImpostaValoriDefault()

            ' StrComp with vbTextCompare ignores case. If the first control on "Tes" is "AnnoRif",
            ' focus starts on YDocRif; otherwise it starts on DDoc.
            GM.Focus(IIf(StrComp(GM.GetNameFirstControlOnPage("Tes"), "AnnoRif", vbTextCompare) = 0, "YDocRif", "DDoc"))
        End Set
    End Property

    ''' <summary>
    ''' After a row is confirmed or dropped, focus returns to Ca, ready for the next article. Header
    ''' confirmation takes the Pantheon path or the normal path, depending on the helper's Pantheon
    ''' flag.
    ''' </summary>
    Private Sub GM_Click(ByVal Name As String) Handles GM.Click
        Select Case Name
            Case "CmdRigOk"
                InserimentoRiga()

                GM.Focus("Ca")
            Case "CmdRigCancel"
                GM.Focus("Ca")
            Case "CmdTesOk"
                If m_PlusCe.Pantheon Then
                    ConfermaDocumentoPantheon()
                Else
                    ConfermaDocumentoNormale()
                End If
            Case "CmdTesCancel"
                GM.Focus("DDoc")
        End Select
    End Sub

    Private Sub GM_Close() Handles GM.Close
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each branch sets Cancel from its function's Boolean result. For Fz_TesDoc, when DocId
    ''' converts to True (a nonzero value), ControlloUscitaDocumento runs first. If it returns True,
    ''' the key is cancelled before RichiamaDocumento is reached.
    ''' </summary>
    Private Sub GM_KeyFunction(ByVal Name As String, ByVal KeyFunctionName As String, ByVal KeyCode As String, ByRef FocusControlName As String, ByRef Cancel As Boolean) Handles GM.KeyFunction

        Select Case KeyFunctionName
            Case "Fz_TesDoc"
                If GM.Value("DocId") Then
                    If ControlloUscitaDocumento() Then
                        Cancel = True
                        Exit Sub
                    End If
                End If
                Cancel = RichiamaDocumento()
            Case "Fz_RigDoc"
                Cancel = VisualizzaRigheDocumento()
            Case "Fz_RigOrd"
                Cancel = VisualizzaRigheOrdine()
            Case "Fz_RigRif"
                Cancel = RichiamaDocumentoRiferimentoRiga()
            Case "Fz_CarRig"
                Cancel = CaricaUltimaRigaInserita()
        End Select
    End Sub

    ''' <summary>
    ''' The decimal count comes from the helper for a type/value pair; the Qt total below uses the
    ''' same call with "V" and the currency.
    ''' </summary>
    Private Sub GM_GetNumberDecimals(ByVal Name As String, ByVal NumberDecimalType As String, ByVal NumberDecimalValue As String, ByRef NumberDecimals As Short)
        NumberDecimals = m_PlusCe.GetNumberDecimals(NumberDecimalType, NumberDecimalValue)
    End Sub

    ''' <summary>
    ''' Every Value argument is ByRef, so whatever the helper writes comes back into the mask as the
    ''' search result.
    ''' </summary>
    Private Sub GM_SearchGrid(ByVal Name As String, ByVal TableName As String, ByVal SearchKey As String, ByVal SearchDirect As Boolean, ByVal ReturnField As String, ByRef Value As Object, ByRef Value1 As Object, ByRef Value2 As Object, ByRef Value3 As Object, ByRef Value4 As Object, ByRef Value5 As Object, ByRef Value6 As Object, ByRef Value7 As Object, ByRef Value8 As Object, ByRef Value9 As Object, ByRef Cancel As Boolean) Handles GM.SearchGrid
        m_PlusCe.SearchGrid(TableName, SearchKey, SearchDirect, ReturnField, Value, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, Cancel)
    End Sub

    Private Sub GM_SearchTable(ByVal Name As String, ByVal TableName As String, ByVal ReturnField As String, ByVal Value1 As String, ByVal Value2 As String, ByVal Value3 As String, ByVal Value4 As String, ByVal Value5 As String, ByVal Value6 As String, ByRef Text As String, ByRef Cancel As Boolean) Handles GM.SearchTable
        m_PlusCe.SearchTable(TableName, ReturnField, Value1, Value2, Value3, Value4, Value5, Value6, Text, Cancel)
    End Sub

    ''' <summary>
    ''' For JConto and JContoDest the text must be numeric and within 0 to 99999; "123456" passes
    ''' the numeric test but fails the range check, and Validating becomes 3.
    ''' </summary>
    Private Sub GM_Validating1(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As GoMaskCE.GoMaskCE.eValidating) Handles GM.Validating1

        Select Case Name
            Case "JConto", "JContoDest"
                If Not GM.IsNumericExt(GM.Value(Name)) Then
                    Validating = 3
                    Exit Sub
                End If

                If m_PlusCe.Int32Parse(GM.Value(Name)) < 0 Or m_PlusCe.Int32Parse(GM.Value(Name)) > 99999 Then
                    Validating = 3
                    Exit Sub
                End If

            Case "Ca"
                ' Trimming and upper-casing first means " c " is handled like "C". "*" leaves
                ' every control as it is.
                Select Case GM.Value(Name).ToString.Trim.ToUpper
                    Case ""
                        With GM
                            .Enabled("YLotto") = False
                            .Enabled("DScadenza") = False
                            .Enabled("Qt") = False

                        End With

                        ' An empty article code disables lot, expiry and quantity, and sends focus
                        ' straight to RagSocRec with Validating 1.
                        If m_RstApp.InsCaRem Then GM.Enabled("DesArt") = False

                        FocusNextControl = "RagSocRec"
                        Validating = 1
                    Case "C"
                        If m_RstApp.InsCaRem Then
                            With GM
                                .Enabled("DesArt") = True
                                .Enabled("YLotto") = False
                                .Enabled("DScadenza") = False
                                .Enabled("Qt") = False
                            End With
                        End If
                    Case "*"
                    Case Else
                        If m_RstApp.InsCaRem Then GM.Enabled("DesArt") = False

                        ' For a lotted article with an empty TpLotto, lot and expiry are both
                        ' enabled for free entry; otherwise the helper sets those controls from
                        ' the lot type.
                        If IsLotti() Then
                            If GM.Value("TpLotto") = "" Then
                                With GM
                                    .Enabled("YLotto") = True
                                    .Enabled("DScadenza") = True
                                End With
                            Else
                                m_PlusCe.ImpostaControlliLotto(GM)
                            End If
                        End If

                        GM.Enabled("Qt") = IsQtEnabled()
                End Select
            Case "Qt"
                ' Quantities above 999999999 get Validating 3.
                If GM.Value(Name) > 999999999 Then
                    Validating = 3
                    Exit Sub
                End If
        End Select

    End Sub

    Private Sub GM_Validating2(ByVal Name As String, ByRef FocusNextControl As String, ByRef Validating As GoMaskCE.GoMaskCE.eValidating) Handles GM.Validating2

        Select Case Name
            Case "JCauMaga"
                If GetCauMaga() Then
                    Validating = 3
                    Exit Sub
                End If
            Case "YDocRif"
                ' A zero reference number is accepted unless the application's StYDocRif is "O".
                If GM.Value(Name) = 0 Then
                    If m_RstApp.StYDocRif = "O" Then
                        Validating = 3
                        Exit Sub
                    End If
                Else
                    If GetDocRif() Then
                        Validating = 3
                        Exit Sub
                    End If

                    ' With YDocEquRif the terminal's own document of the same year, type and
                    ' sequence with that number is loaded as well. CaricaDocumento returns False
                    ' when it loads, and the reference document is then read again over it.
                    If m_RstApp.YDocEquRif Then
                        If Not CaricaDocumento(CShort(GM.Value("Anno")), GM.Value("TpDoc"), GM.Value("JSeqDoc"), CInt(GM.Value("YDocRif"))) Then
                            If GetDocRif() Then
                                Validating = 3
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            Case "YCommessa"
                ' Job 0 is accepted without a lookup. A negative job is allowed only when the
                ' causal's ReadCommessaTrp is set, and only then does GetCommessa run.
                If GM.Value(Name) = 0 Then
                    Exit Sub
                End If

                If (Not m_RstCma.ReadCommessaTrp) And (GM.Value(Name) < 0) Then
                    Validating = 3
                    Exit Sub
                End If
                If GetCommessa() Then
                    Validating = 3
                    Exit Sub
                End If
            Case "JConto"
                ' Once the account is found, the multiple order selection is rebuilt with 0, and
                ' the lookups on the Tes, Rig and Tra pages are rerun against the new account.
                If GetConto(False, False) Then
                    Validating = 3
                    Exit Sub
                End If

                CreaSelezioneMultiplaOrdini(0)

                GM.SearchTableControls("Tes")
                GM.SearchTableControls("Rig")
                GM.SearchTableControls("Tra")
            Case "JContoDest"
                If GetContoDest() Then
                    Validating = 3
                    Exit Sub
                End If

                GM.SearchTableControls("Tes")
            ' Delivery address 0 skips the lookup. Any other value must be found, and then the
            ' order selection and the Rig lookups are refreshed.
            Case "JRecapito"
                If GM.Value(Name) = 0 Then
                    Exit Sub
                End If

                If GetRecapito() Then
                    Validating = 3
                    Exit Sub
                End If

                CreaSelezioneMultiplaOrdini(0)

                GM.SearchTableControls("Rig")
            Case "Ca"
                ' RicercaArticolo returns the Validating value itself and may change
                ' FocusNextControl.
                Validating = RicercaArticolo(FocusNextControl)
            Case "YLotto"
                Validating = RicercaLotto()
            Case "DScadenza"
                Validating = RicercaScadenza()
            Case "Qt"
                ' A zero quantity is accepted only on a row that carries a nonzero RigaRifId.
                If GM.Value(Name) = 0 And GM.Value("RigaRifId") = 0 Then
                    Validating = 3
                    Exit Sub
                End If

                If ControlloEsistenza() Then
                    Validating = 3
                    Exit Sub
                End If

                If ControlloQuantitaEvasa() Then
                    Validating = 3
                    Exit Sub
                End If

                ' The total is Qt times PzNetto, rounded to the currency's decimals. Math.Round
                ' rounds halves to even, so Qt 3 and PzNetto 1.5 with 0 decimals gives 4.5, which
                ' becomes 4.
                GM.Value("ATotale") = Math.Round((CDbl(GM.Value("Qt")) * CDbl(GM.Value("PzNetto"))), m_PlusCe.GetNumberDecimals("V", GM.Value("JValuta")))

            Case "JPagamento"
                If GetPagamento() Then
                    Validating = 3
                    Exit Sub
                End If
        End Select

    End Sub

    Private Sub GM_BarCodeSuffixChanged(ByVal Name As String, ByRef FocusNextControl As String) Handles GM.BarCodeSuffixChanged
        Select Case Name
            Case "YDocRif"
                ' Only YDocRif reacts, by pointing the next focus at the "@NextControl" name.
                FocusNextControl = "@NextControl"
        End Select
    End Sub

    Private Sub GM_GotFocusStart(ByVal Name As String) Handles GM.GotFocusStart
        Select Case Name
            Case "Ca"
                ' Entering the article field resets the function keys to the row set.
                ImpostaTastiFunzioneRiga()
        End Select
    End Sub

    Private Sub GM_GridBind(ByVal Name As String, ByVal GridName As String, ByVal TableName As String, ByVal KeyName As String, ByVal Value1 As Object, ByVal Value2 As Object, ByVal Value3 As Object, ByVal Value4 As Object, ByVal Value5 As Object, ByVal Value6 As Object, ByVal Value7 As Object, ByVal Value8 As Object, ByVal Value9 As Object, ByRef GridBindingSource As BindingSource, ByRef Cancel As Boolean) Handles GM.GridBind
        m_PlusCe.SearchGridBind(TableName, KeyName, Value1, Value2, Value3, Value4, Value5, Value6, Value7, Value8, Value9, GridBindingSource, Cancel)
    End Sub

    ''' <summary>
    ''' Runs after the form has closed; the helper is released here and not before.
    ''' </summary>
    Private Sub fpInpDoc_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        m_PlusCe.Destroy()
    End Sub

    Private Sub fpInpDoc_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' A True result from the control's own closing check cancels the form close.
        e.Cancel = GM.ClosingValidating()
    End Sub

    Private Sub GM_Closing(ByRef Cancel As Boolean) Handles GM.Closing
        ' The multiple order selection is deleted only when leaving goes ahead, so a cancelled
        ' close keeps it.
        Cancel = ControlloUscitaDocumento()

        If Not Cancel Then CancellaSelezioneMultiplaOrdini()
    End Sub

    Private Sub GM_SearchingDirectGrid(ByVal Name As String, ByRef Cancel As Boolean) Handles GM.SearchingDirectGrid
        Select Case Name
            Case "JConto", "JContoDest"
                ' A numeric account code skips the direct grid search and is left to the JConto
                ' and JContoDest validations.
                If GM.IsNumericExt(GM.Value(Name)) Then Cancel = True
        End Select
    End Sub

    ''' <summary>
    ''' Returns True, leaving every field unchanged, when the causal lookup fails. Otherwise both
    ''' deposits start from the helper's JDep and both account types start as "N". Sequence values
    ''' are laid over them, then causal values, so the causal wins. For example, sequence "A" and
    ''' causal "B" give "B"; an empty causal gives "A"; both empty leave JDep.
    ''' </summary>
    Private Function GetCauMaga() As Boolean
        'Cerca Causale di  Magazzino
        If m_PlusCe.GetDataCauMagazzino(GM.Value("JCauMaga"), m_RstCma) Then Return True

        With GM
            .Value("JDepPri") = m_PlusCe.JDep
            .Value("JDepSec") = m_PlusCe.JDep
            .Value("TpConto") = "N"
            .Value("TpContoDest") = "N"
        End With

        If m_RstSeq.JDepPri <> "" Then
            GM.Value("JDepPri") = m_RstSeq.JDepPri
        End If

        If m_RstCma.JDepPri <> "" Then
            GM.Value("JDepPri") = m_RstCma.JDepPri
        End If

        If m_RstSeq.JDepSec <> "" Then
            GM.Value("JDepSec") = m_RstSeq.JDepSec
        End If

        If m_RstCma.JDepSec <> "" Then
            GM.Value("JDepSec") = m_RstCma.JDepSec
        End If

        If m_RstSeq.TpConto <> "N" Then
            GM.Value("TpConto") = m_RstSeq.TpConto

            ' An account number is copied only when it is nonzero, so a zero keeps whatever JConto
            ' already held.
            If m_RstSeq.JConto <> 0 Then GM.Value("JConto") = m_RstSeq.JConto.ToString
        End If

        If m_RstCma.TpConto <> "N" Then
            GM.Value("TpConto") = m_RstCma.TpConto

            If m_RstCma.JConto <> 0 Then GM.Value("JConto") = m_RstCma.JConto.ToString
        End If

        If m_RstSeq.TpContoDest <> "N" Then
            GM.Value("TpContoDest") = m_RstSeq.TpContoDest

            If m_RstSeq.JContoDest <> 0 Then GM.Value("JContoDest") = m_RstSeq.JContoDest.ToString
        End If

        If m_RstCma.TpContoDest <> "N" Then
            GM.Value("TpContoDest") = m_RstCma.TpContoDest

            ' Unlike the other branches, a zero destination account on the causal clears
            ' JContoDest to an empty string.
            GM.Value("JContoDest") = IIf(m_RstCma.JContoDest <> 0, m_RstCma.JContoDest.ToString, "")
        End If

        ' The labels follow the final types: "C" and "F" get customer or supplier captions, and
        ' any other type gets a blank label.
        Select Case GM.Value("TpConto")
            Case "C"
                GM.LabelText("JConto") = "Cliente"
            Case "F"
                GM.LabelText("JConto") = "Fornitore"
            Case Else
                GM.LabelText("JConto") = ""
        End Select

        Select Case GM.Value("TpContoDest")
            Case "C"
                GM.LabelText("JContoDest") = "Cli.dest."
            Case "F"
                GM.LabelText("JContoDest") = "Forn.dest."
            Case Else
                GM.LabelText("JContoDest") = ""
        End Select
        Return False
    End Function

End Class
