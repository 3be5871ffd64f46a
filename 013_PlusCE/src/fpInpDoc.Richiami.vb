' Lets the document-entry form recall an existing document or row through modal lookup dialogs,
' then copies the output parameters of a prepared SQL command into the GM mask fields.
' RichiamaDocumento picks a dialog according to m_RstApp.StYDoc and hands the chosen key to
' CaricaDocumento. RichiamaDocumentoRiferimentoRiga does the same for a row's reference document
' and ends in GetDocRifRiga. The three row loaders fill the same row fields from SetCommandRiga in
' modes "N", "O" and "U". In the methods whose outcome is visible here, True means the recall was
' cancelled or refused and False means the mask may carry on.
Imports System.Data.SqlClient

Partial Public Class fpInpDoc
    Inherits System.Windows.Forms.Form

#Region " Declarations "

#End Region

#Region " Methods "
    ''' <summary>
    ''' StYDoc "F" or "S" opens the fwInpDoc search list keyed on document date. Any other value
    ''' opens fpNumDoc, where the number is typed directly. Both dialogs report Anno, YDoc and
    ''' Cancel, which then drive the same load-or-reset step at the end.
    ''' </summary>
    Private Function RichiamaDocumento() As Boolean
        Dim Cancel As Boolean
        Dim TpDoc As String = ""
        Dim JSeqDoc As String = ""
        Dim YDoc As Integer = 0
        Dim Anno As Short = 0
        '--- 04/05/2004
        Select Case m_RstApp.StYDoc
            Case "F", "S"
                Dim fpInpDoc As New fwInpDoc()
                With fpInpDoc
                    .LoadForm(m_PlusCe)
                    .SearchKey = "DDoc"
                    .SearchDirect = True
                    ' Starts the date search at 1 January of the current year in yyyymmdd form.
                    ' For example, 2024 * 10000 + 101 = 20240101.
                    .SearchValue = (Now.Year * 10000 + 101).ToString
                    .Anno = 0
                    .TpDoc = CType(GM.Value("TpDoc", True, -1), String)
                    .JSeqDoc = CType(GM.Value("JSeqDoc", True, -1), String)
                    .TpConto = CType(GM.Value("TpConto", True, -1), String)
                    .JConto = 0
                    .Evaso = ""
                    ' In "S" mode the list is asked for "S" through SoloStDoc. Every other value
                    ' that reaches this branch ("F") sends "N".
                    .SoloStDoc = IIf(m_RstApp.StYDoc = "S", "S", "N")
                    .RigaZero = "S"
                    .ReturnField = "YDoc"
                    .SearchRefresh()
                    .ShowDialog()
                    Anno = .Anno
                    ' In this branch type and sequence are read back from the mask, not from the
                    ' dialog. The picked number is therefore paired with the TpDoc/JSeqDoc already
                    ' in GM.
                    TpDoc = CType(GM.Value("TpDoc", True, -1), String)
                    JSeqDoc = CType(GM.Value("JSeqDoc", True, -1), String)
                    YDoc = CType(.ReturnValue, Integer)
                    Cancel = .Cancel
                End With
            Case Else
                Dim fpNumDoc As New fpNumDoc()
                With fpNumDoc
                    .LoadForm("YDoc", CType(GM.Value("TpDoc", True, -1), String), m_PlusCe)
                    .Anno = CType(GM.Value("Anno", True, -1), Short)
                    .TpDoc = CType(GM.Value("TpDoc", True, -1), String)
                    .JSeqDoc = CType(GM.Value("JSeqDoc", True, -1), String)
                    .TpConto = CType(GM.Value("TpConto", True, -1), String)
                    .JConto = 0
                    .Evaso = ""
                    .ShowDialog()
                    Anno = .Anno
                    TpDoc = .TpDoc
                    JSeqDoc = .JSeqDoc
                    YDoc = .YDoc
                    Cancel = .Cancel
                End With
        End Select
        ' A cancelled dialog returns True before anything in the mask changes.
        If Cancel Then Return True
        ' A number of 0 means no existing document was chosen. The mask is reset to defaults and
        ' False lets entry of a new document go on.
        If YDoc = 0 Then
            ImpostaValoriDefault()
            Return False
        Else
            ' CaricaDocumento returns True when the document is missing or refused, and that is
            ' passed straight up to the caller.
            If Not CaricaDocumento(Anno, TpDoc, JSeqDoc, YDoc) Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' After SetCommandGetDoc prepares the command in mode "N" for the given key, only its output
    ''' parameters are read. There are three refusals, each returning True with the mask untouched:
    ''' a missing document returns silently, while an invoiced one, or a printed one when StYDoc is
    ''' "S", shows a message first. Otherwise the mask enters Update state and is filled, and the
    ''' method returns False.
    ''' </summary>
    Private Function CaricaDocumento(ByVal Anno As Short, ByVal TpDoc As String, ByVal JSeqDoc As String, ByVal YDoc As Integer) As Boolean
        Using cmd As New SqlClient.SqlCommand
            SetCommandGetDoc(cmd, "N", Anno, TpDoc, JSeqDoc, YDoc)
            ' @Exists is tested before any other parameter, so a missing document never reaches
            ' the invoiced or printed checks.
            If Not cmd.Parameters("@Exists").Value Then
                Return True
            End If
            If cmd.Parameters("@StFat").Value = True Then
                m_PlusCe.MsgBoxErr("Documento già fatturato", "Document already invoiced", MsgBoxStyle.OkOnly)
                Return True
            End If
            ' The printed check applies only in "S" mode, which matches the printed-only filter
            ' that RichiamaDocumento requests from the search list.
            If m_RstApp.StYDoc = "S" And cmd.Parameters("@StDoc").Value = True Then
                m_PlusCe.MsgBoxErr("Documento già stampato", "Document already printed", MsgBoxStyle.OkOnly)
                Return True
            End If
            GM.ProcState = GoMaskCE.GoMaskCE.eProcState.Update
            ' Titles the form with the key, for example TpDoc "BL", JSeqDoc "1", YDoc 42 gives
            ' "MODIFICA BL/1/42".
            Text = "MODIFICA " + TpDoc + "/" + JSeqDoc + "/" + YDoc.ToString
            With GM
                'CAMPI NASCOSTI
                .Value("DocId") = cmd.Parameters("@DocId").Value
                ' A field list like this one can only show values that a matching output parameter
                ' provides, so any new field needs a parameter in SetCommandGetDoc.
                .Value("DocRifId") = cmd.Parameters("@DocRifId").Value
                .Value("AnnoRif") = cmd.Parameters("@AnnoRif").Value
                .Value("TpDocRif") = cmd.Parameters("@TpDocRif").Value
                .Value("JSeqDocRif") = cmd.Parameters("@JSeqDocRif").Value
                .Value("YDocRif") = cmd.Parameters("@YDocRif").Value
                '--- riga
                .Value("DocRifIdRiga") = cmd.Parameters("@DocRifId").Value
                .Value("AnnoRifRiga") = cmd.Parameters("@AnnoRif").Value
                .Value("JSeqDocRifRiga") = cmd.Parameters("@JSeqDocRif").Value
                .Value("YDocRifRiga") = cmd.Parameters("@YDocRif").Value
                '--- 27/10/2017
                .Value("CommessaId") = cmd.Parameters("@CommessaId").Value
                .Value("AnnoCommessa") = cmd.Parameters("@AnnoCommessa").Value
                .Value("JSeqCommessa") = cmd.Parameters("@JSeqCommessa").Value
                .Value("YCommessa") = cmd.Parameters("@YCommessa").Value
                '--- testata
                .Value("TpConto") = cmd.Parameters("@TpConto").Value.ToString()
                .Value("JConto") = cmd.Parameters("@JConto").Value.ToString()
                .Value("TpContoDest") = cmd.Parameters("@TpContoDest").Value.ToString()
                .Value("JContoDest") = cmd.Parameters("@JContoDest").Value.ToString()
                .Value("JRecapito") = cmd.Parameters("@JRecapito").Value
                .Value("RagSocRec") = cmd.Parameters("@RagSocRec").Value
                .Value("IndirizzoRec") = cmd.Parameters("@IndirizzoRec").Value
                .Value("CapRec") = cmd.Parameters("@CapRec").Value
                .Value("CittaRec") = cmd.Parameters("@CittaRec").Value
                .Value("ProvinciaRec") = cmd.Parameters("@ProvinciaRec").Value
                .Value("JValuta") = cmd.Parameters("@JValuta").Value
                .Value("JListino") = cmd.Parameters("@JListino").Value
                .Value("JAgente") = cmd.Parameters("@JAgente").Value
                .Value("JIva") = cmd.Parameters("@JIva").Value
                .Value("JCompilatore") = cmd.Parameters("@JCompilatore").Value
                .Value("JPreparatore") = cmd.Parameters("@JPreparatore").Value
                .Value("JPagamento") = cmd.Parameters("@JPagamento").Value
                .Value("JBanca") = cmd.Parameters("@JBanca").Value
                .Value("JVettore") = cmd.Parameters("@JVettore").Value
                .Value("JSpedizione") = cmd.Parameters("@JSpedizione").Value
                .Value("JPorto") = cmd.Parameters("@JPorto").Value
                .Value("JImballo") = cmd.Parameters("@JImballo").Value
                .Value("Colli") = cmd.Parameters("@Colli").Value
                .Value("PesoLordo") = cmd.Parameters("@PesoLordo").Value
                .Value("PesoNetto") = cmd.Parameters("@PesoNetto").Value
                .Value("DPartenza") = cmd.Parameters("@DPartenza").Value
                .Value("OraPartenza") = cmd.Parameters("@OraPartenza").Value
                ' The totals use the two-argument form of Value, unlike the header fields above.
                .Value("TotQt", True) = cmd.Parameters("@TotQt").Value
                .Value("TotImporto", True) = cmd.Parameters("@TotImporto").Value
                .Value("TotRighe", True) = cmd.Parameters("@TotRighe").Value
            End With
            ' Runs once for each table group ("Tes", "Rig", "Tra"), after every value has been
            ' assigned from the command.
            GM.SearchTableControls("Tes")
            GM.SearchTableControls("Rig")
            GM.SearchTableControls("Tra")
            Return False
        End Using
    End Function
    ''' <summary>
    ''' The dialog depends on m_RstApp.StYDocRifRiga. "F" opens a search list restricted to the
    ''' customer's open documents of type TpDocRif. "R" and "S" open fpDocSel for the host and load
    ''' nothing here. Any other value opens fpNumDoc pre-filled with the row's current reference. On
    ''' confirm, GetDocRifRiga receives the chosen key and its result is returned.
    ''' </summary>
    Private Function RichiamaDocumentoRiferimentoRiga() As Boolean
        Dim Cancel As Boolean
        Dim TpDoc As String = ""
        Dim JSeqDoc As String = ""
        Dim YDoc As Integer = 0
        Dim Anno As Short = 0
        Cancel = False
        Select Case m_RstApp.StYDocRifRiga
            Case "F"
                Dim fpInpDoc As New fwInpDoc()
                With fpInpDoc
                    .LoadForm(m_PlusCe)
                    .SearchKey = "JConto"
                    .SearchDirect = True
                    .SearchValue = (Now.Year * 10000 + 101).ToString
                    .Anno = 0
                    .TpDoc = CType(GM.Value("TpDocRif", True, -1), String)
                    .JSeqDoc = ""
                    ' When ScontiContoDest is set, the destination account is searched instead of
                    ' the main account. IIf evaluates both GM reads whichever one it picks.
                    .TpConto = CType(IIf(m_RstSeq.ScontiContoDest, GM.Value("TpContoDest", True, -1), GM.Value("TpConto", True, -1)), String)
                    .JConto = CType(IIf(m_RstSeq.ScontiContoDest, GM.Value("JContoDest", True, -1), GM.Value("JConto", True, -1)), Integer)
                    ' The account is locked in the dialog, so the user cannot look at another
                    ' customer's documents.
                    .JContoEnabled = False
                    .Evaso = "N"
                    .RigaZero = "S"
                    .ReturnField = "YDoc"
                    .SearchRefresh()
                    .ShowDialog()
                    Anno = .Anno
                    ' The type comes from the mask's TpDocRif, while the sequence comes from the
                    ' dialog, because the search passed an empty JSeqDoc.
                    TpDoc = CType(GM.Value("TpDocRif", True, -1), String)
                    JSeqDoc = .JSeqDoc
                    YDoc = CType(.ReturnValue, Integer)
                    Cancel = .Cancel
                End With
            Case "R", "S"
                Dim fpDocSel As New fpDocSel()
                With fpDocSel
                    .LoadForm(m_PlusCe)
                    .HostId = m_HostId
                    .ShowDialog()
                End With
                ' Returns False however fpDocSel was closed, because its Cancel is never read.
                Return False
            Case Else
                Dim fpNumDoc As New fpNumDoc()
                With fpNumDoc
                    .LoadForm("JConto", CType(GM.Value("TpDocRif", True, -1), String), m_PlusCe)
                    .Anno = CType(GM.Value("AnnoRifRiga", True, -1), Short)
                    .TpDoc = CType(GM.Value("TpDocRif", True, -1), String)
                    .JSeqDoc = CType(GM.Value("JSeqDocRifRiga", True, -1), String)
                    .YDoc = CType(GM.Value("YDocRifRiga", True, -1), Integer)
                    .TpConto = CType(GM.Value("TpConto", True, -1), String)
                    ' JConto is stored in GM as a string (see CaricaDocumento), so it is parsed
                    ' back to an integer for the dialog.
                    .JConto = m_PlusCe.Int32Parse(CType(GM.Value("JConto", True, -1), String))
                    .Evaso = "N"
                    .ShowDialog()
                    Anno = .Anno
                    TpDoc = .TpDoc
                    JSeqDoc = .JSeqDoc
                    YDoc = .YDoc
                    Cancel = .Cancel
                End With
        End Select
        If Cancel Then Return True
        Return GetDocRifRiga(Anno, TpDoc, JSeqDoc, YDoc)
    End Function
    ''' <summary>
    ''' Lists the rows of the current DocId in fpDocRig. On confirm, SetCommandRiga in mode "N"
    ''' fetches the chosen row and lot, and its values overwrite the row fields so the row can be
    ''' edited. Returns the dialog's Cancel.
    ''' </summary>
    Private Function VisualizzaRigheDocumento() As Boolean
        Dim Cancel As Boolean = False
        Dim fpDocRig As New fpDocRig()
        Dim RigaId As Integer
        Dim YLotto As String
        With fpDocRig
            .LoadForm(m_PlusCe)
            .DocId = CType(GM.Value("DocId", True, -1), Integer)
            .ShowDialog()
            Cancel = .Cancel
            RigaId = .RigaId
            YLotto = .YLotto
        End With
        If Not Cancel Then
            Using cmd As New SqlClient.SqlCommand
                SetCommandRiga(cmd, "N", RigaId, YLotto)
                With cmd
                    GM.Value("RigaId", True) = .Parameters("@RigaId").Value
                    GM.Value("RigaRifId", True) = .Parameters("@RigaRifId").Value
                    ' JDep is written with the three-argument form of Value, unlike the other row
                    ' fields.
                    GM.Value("JDep", True, -1) = .Parameters("@JDep").Value
                    GM.Value("CaId", True) = .Parameters("@CaId").Value
                    GM.Value("VarId", True) = .Parameters("@VarId").Value
                    GM.Value("Ca") = .Parameters("@Ca").Value
                    GM.Value("DesArt", True) = .Parameters("@DesArt").Value
                    GM.Value("Um", True) = .Parameters("@Um").Value
                    GM.Value("TpLotto", True) = .Parameters("@TpLotto").Value
                    GM.Value("YLotto", True) = .Parameters("@YLotto").Value
                    GM.Value("DScadenza", True) = .Parameters("@DScadenza").Value
                    GM.Value("Qt") = .Parameters("@Qt").Value
                    GM.Value("QtEsi", True) = .Parameters("@QtEsi").Value
                    GM.Value("PzNetto", True) = .Parameters("@PzNetto").Value
                    GM.Value("ATotale", True) = .Parameters("@ATotale").Value
                    GM.Value("PesoLordoRig", True) = .Parameters("@PesoLordo").Value        'Incongruenza nome parametri
                    GM.Value("PesoNettoRig", True) = .Parameters("@PesoNetto").Value
                End With
            End Using
            ' Lot controls are set only after TpLotto and YLotto have been loaded.
            m_PlusCe.ImpostaControlliLotto(GM)
        End If
        ' The grid refresh and the totals run on both the confirm and the cancel path.
        If IsGrdRigheEnabled() Then GM.GridRefresh("DocId")
        GetTotali()
        Return Cancel
    End Function
    ''' <summary>
    ''' Picks a row of the referenced order in fpDocOrd, filtered by the primary depot and the
    ''' current document. The row is built as a new document row (RigaId 0) pointing at the order
    ''' row through RigaRifId. Lot, expiry and quantity come from the dialog's residual choice
    ''' rather than from the order row. Returns True on cancel or on a zero-price refusal.
    ''' </summary>
    Private Function VisualizzaRigheOrdine() As Boolean
        Dim Cancel As Boolean = False
        Dim fpDocOrd As New fpDocOrd()
        Dim DocOrdId As Integer
        Dim RigaId As Integer
        Dim DScadenza As Integer
        Dim QtResiduo As Decimal
        Dim YLotto As String
        With fpDocOrd
            .LoadForm(m_PlusCe)
            .HostId = m_HostId
            .JDep = CType(GM.Value("JDepPri", True, -1), String)
            .DocId = CType(GM.Value("DocId", True, -1), Integer)
            .DocOrdId = CType(GM.Value("DocRifIdRiga", True, -1), Integer)
            .ShowDialog()
            Cancel = .Cancel
            RigaId = .RigaId
            YLotto = .YLotto
            DScadenza = .DScadenza
            QtResiduo = .QtResiduo
        End With
        If Not Cancel Then
            Using cmd As New SqlClient.SqlCommand
                SetCommandRiga(cmd, "O", RigaId, "")
                ' The zero-price check applies only when ChkPzInsDoc is set and the row has an
                ' item (CaId > 0). Rows without an item pass even at price 0.
                If m_RstCma.ChkPzInsDoc And cmd.Parameters("@PzNetto").Value = 0 And cmd.Parameters("@CaId").Value > 0 Then
                    m_PlusCe.MsgBoxErr("Articolo con prezzo a zero", "Item with zero price", MsgBoxStyle.OkOnly)
                    ' Nothing has been written to the mask yet, so a refusal leaves the previous
                    ' row values in place.
                    Return True
                End If
                With cmd
                    ' RigaId 0 makes the row a new insert, not an edit of the order row.
                    GM.Value("RigaId", True) = 0
                    GM.Value("RigaRifId", True) = RigaId
                    GM.Value("CaId", True) = .Parameters("@CaId").Value
                    GM.Value("VarId", True) = .Parameters("@VarId").Value
                    GM.Value("Ca") = .Parameters("@Ca").Value
                    GM.Value("DesArt", True) = .Parameters("@DesArt").Value
                    GM.Value("Um", True) = .Parameters("@Um").Value
                    GM.Value("TpLotto", True) = .Parameters("@TpLotto").Value
                    GM.Value("YLotto", True) = YLotto
                    GM.Value("DScadenza", True) = DScadenza
                    GM.Value("Qt", True) = QtResiduo
                    GM.Value("QtEsi", True) = .Parameters("@QtEsi").Value
                    GM.Value("PzNetto", True) = .Parameters("@PzNetto").Value
                    ' The amount is recomputed from the residual quantity, not taken from the
                    ' order. It is rounded to the currency's decimals, for example 3.5 × 12.345 =
                    ' 43.2075, which becomes 43.21 with two decimals. Math.Round's default to-even
                    ' rule affects exact midpoints only.
                    GM.Value("ATotale", True) = Math.Round(CDbl(QtResiduo) * CDbl(.Parameters("@PzNetto").Value), m_PlusCe.GetNumberDecimals("V", CType(GM.Value("JValuta", True, -1), String)))
                    GM.Value("PesoLordoRig", True) = .Parameters("@PesoLordo").Value
                    GM.Value("PesoNettoRig", True) = .Parameters("@PesoNetto").Value
                    ' JDepDaDocRif decides whether the depot follows the order row or the form's
                    ' primary depot.
                    If m_RstCma.JDepDaDocRif Then
                        GM.Value("JDep", True) = .Parameters("@JDep").Value
                    Else
                        GM.Value("JDep", True) = GM.Value("JDepPri", True, -1)
                    End If
                End With
                m_PlusCe.ImpostaControlliLotto(GM)
            End Using
        End If
        Return Cancel
    End Function
    ''' <summary>
    ''' Reloads the row most recently inserted, using SetCommandRiga in mode "U" with no row id or
    ''' lot. Lot controls, the grid and the totals are then refreshed. The method always returns
    ''' False.
    ''' </summary>
    Private Function CaricaUltimaRigaInserita() As Boolean
        Using cmd As New SqlClient.SqlCommand
            SetCommandRiga(cmd, "U", 0, "")
            With cmd
                ' In this mode the row id is read from @RigaOutId, not from @RigaId as in the
                ' other loaders.
                GM.Value("RigaId", True) = .Parameters("@RigaOutId").Value
                GM.Value("RigaRifId", True) = .Parameters("@RigaRifId").Value
                GM.Value("JDep", True) = .Parameters("@JDep").Value
                GM.Value("CaId", True) = .Parameters("@CaId").Value
                GM.Value("VarId", True) = .Parameters("@VarId").Value
                GM.Value("Ca") = .Parameters("@Ca").Value
                GM.Value("DesArt", True) = .Parameters("@DesArt").Value
                GM.Value("Um", True) = .Parameters("@Um").Value
                GM.Value("TpLotto", True) = .Parameters("@TpLotto").Value
                GM.Value("YLotto", True) = .Parameters("@YLotto").Value
                GM.Value("DScadenza", True) = .Parameters("@DScadenza").Value
                GM.Value("Qt") = .Parameters("@Qt").Value
                GM.Value("QtEsi", True) = .Parameters("@QtEsi").Value
                GM.Value("PzNetto", True) = .Parameters("@PzNetto").Value
                GM.Value("ATotale", True) = .Parameters("@ATotale").Value
                GM.Value("PesoLordoRig", True) = .Parameters("@PesoLordo").Value
                GM.Value("PesoNettoRig", True) = .Parameters("@PesoNetto").Value
            End With
        End Using
        With m_PlusCe
            .ImpostaControlliLotto(GM)
            If IsGrdRigheEnabled() Then GM.GridRefresh("DocId")
            GetTotali()
            Return False
        End With
    End Function

#End Region


End Class
