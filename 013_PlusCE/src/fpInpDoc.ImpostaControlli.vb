Imports System.Data.SqlClient

Partial Public Class fpInpDoc
    Inherits System.Windows.Forms.Form

#Region " Codice generato da Progettazione Windows Form "

    'Richiesto da Progettazione Windows Form.
    'Può essere modificato in Progettazione Windows Form.  
    'Non modificarlo nell'editor del codice.
#End Region

#Region "Variabili Locali"

    '
#End Region

#Region "Inizializzazione Maschera"

#End Region

#Region "Proprietà Form"

#End Region

#Region "Metodi Privati"

    Private Sub ImpostaControlli()
        ' Each State below is copied straight from one m_RstApp setting. In the Hidden lines the
        ' right-hand = is a comparison, so Fz_TesDoc and Fz_RigRif are hidden exactly when their
        ' setting equals "N".
        With GM
            '
            .TextBarCodeSuffix("") = Convert.ToInt16(m_PlusCe.BarCodeSuffix)
            '
            '-- Testata
            .Hidden("Fz_TesDoc") = m_RstApp.StYDoc = "N"
            .State("DDoc") = m_RstApp.StDDoc
            .State("YDdt") = m_RstApp.StYDdt
            .State("DDdt") = m_RstApp.StDDdt
            .State("JCauMaga") = m_RstApp.StJCauMaga
            ' The lookup key appends the document type and sequence to "$CMA". For example, TpDoc
            ' "DDT" and JSeqDoc "1" give "TabDes,DesTab,$CMADDT1,JCauMaga", so the reasons offered
            ' depend on both values.
            .SearchTableCommand("JCauMaga") = "TabDes,DesTab,$CMA" & _
                                              m_RstApp.TpDoc & _
                                              CStr(m_RstApp.JSeqDoc) & _
                                              ",JCauMaga"
            ' The grid search uses the same key as the table search above. The two strings must
            ' change together or the grid and the field lookup would read different lists.
            .SearchGridCommand("JCauMaga") = "TabDes,DesTab,True,JTab,$CMA" & _
                                             m_RstApp.TpDoc & _
                                             CStr(m_RstApp.JSeqDoc)
            .State("AnnoRif") = m_RstApp.StAnnoDocRif
            ' The label shows the description of the referenced document type, the same GetDesBas
            ' text used for Fz_RigRif below and in the GetDocRif messages.
            .LabelText("AnnoRif") = m_PlusCe.GetDesBas("DREWCE", m_RstApp.TpDocRif)
            .State("JSeqDocRif") = m_RstApp.StJSeqDocRif
            .State("YDocRif") = m_RstApp.StYDocRif
            ' All three job-order fields follow one setting, StYCommessa, so year, sequence and
            ' number are always enabled or disabled together.
            .State("AnnoCommessa") = m_RstApp.StYCommessa
            .State("JSeqCommessa") = m_RstApp.StYCommessa
            .State("YCommessa") = m_RstApp.StYCommessa
            .State("JDepPri") = m_RstApp.StJDepPri
            .State("JDepSec") = m_RstApp.StJDepSec
            .State("JConto") = m_RstApp.StJConto
            .State("JContoDest") = m_RstApp.StJContoDest
            .State("JRecapito") = m_RstApp.StJRecapito
            .State("DConsegnaTes") = m_RstApp.StDConsegnaTes
            .State("JValuta") = m_RstApp.StJValuta
            .State("JListino") = m_RstApp.StJListino
            .State("JAgente") = m_RstApp.StJAgente
            .State("JIva") = m_RstApp.StJIva
            .State("JCompilatore") = m_RstApp.StJCompilatore
            .State("JPreparatore") = m_RstApp.StJPreparatore
            '
            '-- Righe
            .Hidden("Fz_RigRif") = (m_RstApp.StYDocRifRiga = "N")
            ' The row-reference key carries the same referenced-type description as the AnnoRif
            ' label. Its visibility is set separately, from StYDocRifRiga.
            .LabelText("Fz_RigRif") = m_PlusCe.GetDesBas("DREWCE", m_RstApp.TpDocRif)
            .Hidden("Fz_CarRig") = Not m_RstApp.FzCarRig
            '
            .State("DesArt") = m_RstApp.StDesArt
            .State("JUbiArt") = m_RstApp.StJUbiArt
            .State("YLotto") = m_RstApp.StYLotto
            .State("DScadenza") = m_RstApp.StDScadenza
            ' The unit of measure follows the quantity setting StQt, not a setting of its own.
            .State("Um") = m_RstApp.StQt
            .State("Qt") = m_RstApp.StQt
            .State("QtEsi") = m_RstApp.StQtEsi
            .State("PzNetto") = m_RstApp.StPzNetto
            .State("ATotale") = m_RstApp.StATotale
            .State("DConsegnaRig") = m_RstApp.StDConsegnaRig
            ' Gross and net row weights share StPesiRig.
            .State("PesoLordoRig") = m_RstApp.StPesiRig
            .State("PesoNettoRig") = m_RstApp.StPesiRig
            '
            '-- Non abilita inserimento manuale in DesArt solo se non prevista inset. manuale ricerca art.
            If Not m_RstApp.InsCaRem Then
                ' With InsCaRem off, DesArt is forced to a plain TextBox.
                .ControlType("DesArt") = GoMaskCE.GoMaskCE.eControlType.TextBox
            End If
            ' The height is passed as text with an "X" suffix. For example, HtDesArt 2 gives "2X".
            .ControlHeight("DesArt", "") = m_RstApp.HtDesArt.ToString & "X"
            '
            .State("CmdRigOk") = m_RstApp.StCmdRighe
            .State("CmdRigCancel") = m_RstApp.StCmdRighe
            '
            '-- Totali
            .State("TotQt") = m_RstApp.StTotQt
            .State("TotImporto") = m_RstApp.StTotImporto
            .State("TotRighe") = m_RstApp.StTotRighe
            '
            '-- Barra di stato
            .State("CaNext") = m_RstApp.StArtPrel
            .State("YLottoNext") = m_RstApp.StLottoPrel
            .State("CaUltRead") = m_RstApp.StUltArtRead
            .State("YLottoUltRead") = m_RstApp.StUltLottoRead
            .State("DesCliForRec") = m_RstApp.StDesCliForRec
            .State("GrdRig") = m_RstApp.StGrdRighe
            ' Name, address, postcode, city and province of the destination all follow the one
            ' setting StDesRecapito.
            .State("RagSocRec") = m_RstApp.StDesRecapito
            .State("IndirizzoRec") = m_RstApp.StDesRecapito
            .State("CapRec") = m_RstApp.StDesRecapito
            .State("CittaRec") = m_RstApp.StDesRecapito
            .State("ProvinciaRec") = m_RstApp.StDesRecapito
            .State("JPagamento") = m_RstApp.StJPagamento
            .State("JVettore") = m_RstApp.StJVettore
            .State("JSpedizione") = m_RstApp.StJSpedizione
            .State("JPorto") = m_RstApp.StJPorto
            .State("JImballo") = m_RstApp.StJImballo
            .State("PesoLordo") = m_RstApp.StPesoLordo
            .State("PesoNetto") = m_RstApp.StPesoNetto
            .State("Colli") = m_RstApp.StColli
            .State("DPartenza") = m_RstApp.StDPartenza
            .State("OraPartenza") = m_RstApp.StOraPartenza
            .State("Note") = m_RstApp.StNote
        End With
        '
        If Not GM.PageControlsVisible("Tra") Then GM.PageRemove("Tra")
        '
    End Sub

    ''' <summary>
    ''' Enables the row function keys by asking the server whether document rows or order rows exist
    ''' to recall. Fz_RigRif stays enabled in every case.
    ''' </summary>
    Private Sub ImpostaTastiFunzioneRiga()
        '
        Dim ExistsDoc As Boolean = False
        Dim ExistsOrd As Boolean = False
        '
        '-- Verifico esistenza righe da richiamare
        If m_SelMulOrd Or _
            GM.Value("DocId", True, -1, "") <> 0 Or _
            GM.Value("DocRifIdRiga", True, -1, "") <> 0 _
        Then
            ' Reached only with multi-order selection on, a saved document or a row reference.
            ' Otherwise the server is not called and both flags stay False, which disables
            ' Fz_RigDoc, Fz_RigOrd and Fz_CarRig.
            Using cmd As New SqlCommand("sp_WinCeDoc_ExistsRighe", m_PlusCe.Connection)
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    '--
                    .Parameters.Add("@HostId", SqlDbType.Char, 12)
                    .Parameters("@HostId").Direction = ParameterDirection.Input
                    .Parameters("@HostId").Value = m_HostId
                    '--
                    .Parameters.Add("@AppId", SqlDbType.Int)
                    .Parameters("@AppId").Direction = ParameterDirection.Input
                    .Parameters("@AppId").Value = m_AppId
                    '--
                    .Parameters.Add("@DocId", SqlDbType.Int)
                    .Parameters("@DocId").Direction = ParameterDirection.Input
                    .Parameters("@DocId").Value = GM.Value("DocId", True, -1, "")
                    '--
                    .Parameters.Add("@DocRifId", SqlDbType.Int)
                    .Parameters("@DocRifId").Direction = ParameterDirection.Input
                    ' The row-level reference is sent, not the header DocRifId. GetDocRifRiga can
                    ' point it at a different document from the header's.
                    .Parameters("@DocRifId").Value = GM.Value("DocRifIdRiga", True, -1, "")
                    '--
                    .Parameters.Add("@ExistsDoc", SqlDbType.Bit)
                    .Parameters("@ExistsDoc").Direction = ParameterDirection.Output
                    '--
                    .Parameters.Add("@ExistsOrd", SqlDbType.Bit)
                    .Parameters("@ExistsOrd").Direction = ParameterDirection.Output
                    '--
                    m_PlusCe.ExecuteNonQuery(cmd)
                    '
                    ExistsDoc = .Parameters("@ExistsDoc").Value
                    ExistsOrd = .Parameters("@ExistsOrd").Value
                    '
                End With
            End Using
        End If

        ' The key caption shows the row reference number when there is one. For example,
        ' YDocRifRiga 125 gives "Res.125", and 0 gives "Residuo".
        GM.KeyFunctionText("Fz_RigOrd") = IIf(GM.Value("YDocRifRiga", True, -1, "") <> 0, _
                                               "Res." & GM.Value("YDocRifRiga", True, -1, "").ToString, _
                                               "Residuo")
        With GM
            .KeyFunctionEnabled("Ca", "Fz_RigDoc") = ExistsDoc
            .KeyFunctionEnabled("Ca", "Fz_RigOrd") = ExistsOrd
            .KeyFunctionEnabled("Ca", "Fz_RigRif") = True
            ' Fz_CarRig is enabled by the same flag as Fz_RigDoc. ImpostaControlli hides it
            ' separately when FzCarRig is off.
            .KeyFunctionEnabled("Ca", "Fz_CarRig") = ExistsDoc
        End With


    End Sub

#End Region

#Region "Metodi Pubblici"
#End Region

#Region "Gestione Eventi"

#End Region

End Class
