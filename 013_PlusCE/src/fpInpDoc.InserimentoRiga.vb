' Records one document line by sending the form's header and line field values to the stored
' procedure sp_WinCeDoc_InsRiga, then copies the returned document id and running totals back into
' the mask fields held by GM. InserimentoRiga also moves the form from Insert to Ready on the
' first saved line, fills the "last read" summary fields and clears the line entry fields. It then
' passes the next line id returned by the procedure to RicercaRigaProposta. Depending on
' application settings, RicercaRigaProposta shows that line as preview text, preloads it into the
' entry fields with the item field highlighted, or does both. m_CaBackColor keeps the item field's
' original background between calls so it can be put back once no line remains to propose.
Imports GoMaskCE
Imports GoMaskCE.GoMaskCE
Imports PlusCE.GoPlusCe
Imports System.Data.SqlClient

Partial Public Class fpInpDoc
    Inherits System.Windows.Forms.Form

    'Inserimento riga documento
    Private Sub InserimentoRiga()
        Dim Anno As Short, YDoc As Integer
        Dim DateNow As Integer
        Dim TimeNow As String
        ' RigaIdNext and QtResiduo are overwritten from output parameters after execution;
        ' RigaIdNext goes to RicercaRigaProposta, where 0 means there is no next line to propose.
        Dim RigaIdNext As Integer
        Dim QtResiduo As Decimal
        RigaIdNext = 0
        QtResiduo = 0
        ' The command runs on the shared connection m_PlusCe.Connection; Using disposes only the
        ' command, and the connection stays open for the other calls.
        Using cm As New SqlCommand("sp_WinCeDoc_InsRiga", m_PlusCe.Connection)
            With cm
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@HostId", SqlDbType.Char, 12)
                .Parameters("@HostId").Direction = ParameterDirection.Input
                .Parameters("@HostId").Value = m_HostId
                .Parameters.Add("@AppId", SqlDbType.Int)
                .Parameters("@AppId").Direction = ParameterDirection.Input
                .Parameters("@AppId").Value = m_AppId
                .Parameters.Add("@DocIdIn", SqlDbType.Int)
                .Parameters("@DocIdIn").Direction = ParameterDirection.Input
                ' The procedure returns the document id in @DocId, and that value is stored back
                ' into this same field after execution, so every later call on this form passes
                ' the id the procedure returned.
                .Parameters("@DocIdIn").Value = GM.Value("DocId")
                .Parameters.Add("@DIns", SqlDbType.Int)
                .Parameters("@DIns").Direction = ParameterDirection.Input
                .Parameters("@DIns").Value = m_PlusCe.DateNow
                .Parameters.Add("@DDoc", SqlDbType.Int)
                .Parameters("@DDoc").Direction = ParameterDirection.Input
                .Parameters("@DDoc").Value = GM.Value("DDoc")
                .Parameters.Add("@YDdt", SqlDbType.VarChar, 15)
                .Parameters("@YDdt").Direction = ParameterDirection.Input
                .Parameters("@YDdt").Value = GM.Value("YDdt")
                .Parameters.Add("@DDdt", SqlDbType.Int)
                .Parameters("@DDdt").Direction = ParameterDirection.Input
                .Parameters("@DDdt").Value = GM.Value("DDdt")
                .Parameters.Add("@DocRifId", SqlDbType.Int)
                .Parameters("@DocRifId").Direction = ParameterDirection.Input
                .Parameters("@DocRifId").Value = GM.Value("DocRifId")
                .Parameters.Add("@JCauMaga", SqlDbType.VarChar, 4)
                .Parameters("@JCauMaga").Direction = ParameterDirection.Input
                .Parameters("@JCauMaga").Value = GM.Value("JCauMaga")
                .Parameters.Add("@JDepPri", SqlDbType.VarChar, 4)
                .Parameters("@JDepPri").Direction = ParameterDirection.Input
                .Parameters("@JDepPri").Value = GM.Value("JDepPri")
                .Parameters.Add("@TpConto", SqlDbType.Char, 1)
                .Parameters("@TpConto").Direction = ParameterDirection.Input
                .Parameters("@TpConto").Value = GM.Value("TpConto")
                .Parameters.Add("@JConto", SqlDbType.Int)
                .Parameters("@JConto").Direction = ParameterDirection.Input
                ' Account, destination and address fields are converted with Int32Parse because
                ' their parameters are Int, while the code fields are passed as they are.
                .Parameters("@JConto").Value = m_PlusCe.Int32Parse(GM.Value("JConto"))
                .Parameters.Add("@TpContoDest", SqlDbType.Char, 1)
                .Parameters("@TpContoDest").Direction = ParameterDirection.Input
                .Parameters("@TpContoDest").Value = GM.Value("TpContoDest")
                .Parameters.Add("@JContoDest", SqlDbType.Int)
                .Parameters("@JContoDest").Direction = ParameterDirection.Input
                .Parameters("@JContoDest").Value = m_PlusCe.Int32Parse(GM.Value("JContoDest"))
                .Parameters.Add("@JRecapito", SqlDbType.Int)
                .Parameters("@JRecapito").Direction = ParameterDirection.Input
                .Parameters("@JRecapito").Value = m_PlusCe.Int32Parse(GM.Value("JRecapito"))
                .Parameters.Add("@JValuta", SqlDbType.VarChar, 3)
                .Parameters("@JValuta").Direction = ParameterDirection.Input
                .Parameters("@JValuta").Value = GM.Value("JValuta")
                .Parameters.Add("@JListino", SqlDbType.VarChar, 4)
                .Parameters("@JListino").Direction = ParameterDirection.Input
                .Parameters("@JListino").Value = GM.Value("JListino")
                .Parameters.Add("@JIva", SqlDbType.VarChar, 4)
                .Parameters("@JIva").Direction = ParameterDirection.Input
                .Parameters("@JIva").Value = GM.Value("JIva")
                .Parameters.Add("@RigaId", SqlDbType.Int)
                .Parameters("@RigaId").Direction = ParameterDirection.Input
                .Parameters("@RigaId").Value = GM.Value("RigaId")
                .Parameters.Add("@RigaRifId", SqlDbType.Int)
                .Parameters("@RigaRifId").Direction = ParameterDirection.Input
                .Parameters("@RigaRifId").Value = GM.Value("RigaRifId")
                .Parameters.Add("@CaId", SqlDbType.Int)
                .Parameters("@CaId").Direction = ParameterDirection.Input
                .Parameters("@CaId").Value = GM.Value("CaId")
                .Parameters.Add("@VarId", SqlDbType.Int)
                .Parameters("@VarId").Direction = ParameterDirection.Input
                .Parameters("@VarId").Value = GM.Value("VarId")
                .Parameters.Add("@DesArt", SqlDbType.VarChar, 100)
                .Parameters("@DesArt").Direction = ParameterDirection.Input
                .Parameters("@DesArt").Value = GM.Value("DesArt")
                .Parameters.Add("@Um", SqlDbType.VarChar, 3)
                .Parameters("@Um").Direction = ParameterDirection.Input
                .Parameters("@Um").Value = GM.Value("Um")
                .Parameters.Add("@YLotto", SqlDbType.VarChar, 30)
                .Parameters("@YLotto").Direction = ParameterDirection.Input
                ' The lot code is upper-cased before it is sent, so the same lot typed in any
                ' letter case is sent as the same text.
                .Parameters("@YLotto").Value = GM.Value("YLotto").ToString.ToUpper
                .Parameters.Add("@DScadenza", SqlDbType.Int)
                .Parameters("@DScadenza").Direction = ParameterDirection.Input
                .Parameters("@DScadenza").Value = GM.Value("DScadenza")
                ' Precision and scale are set explicitly on every Decimal parameter, input or
                ' output, so quantities and totals carry up to 5 decimal places.
                .Parameters.Add("@Qt", SqlDbType.Decimal)
                .Parameters("@Qt").Direction = ParameterDirection.Input
                .Parameters("@Qt").Precision = 18
                .Parameters("@Qt").Scale = 5
                .Parameters("@Qt").Value = GM.Value("Qt")
                .Parameters.Add("@PzOff", SqlDbType.Bit)
                .Parameters("@PzOff").Direction = ParameterDirection.Input
                .Parameters("@PzOff").Value = GM.Value("PzOff")
                .Parameters.Add("@JImballoPck", SqlDbType.VarChar, 3)
                .Parameters("@JImballoPck").Direction = ParameterDirection.Input
                .Parameters("@JImballoPck").Value = GM.Value("JImballoPck")
                ' The output parameters from here on have no value until ExecuteNonQuery has
                ' returned.
                .Parameters.Add("@DocId", SqlDbType.Int)
                .Parameters("@DocId").Direction = ParameterDirection.Output
                .Parameters.Add("@Anno", SqlDbType.SmallInt)
                .Parameters("@Anno").Direction = ParameterDirection.Output
                .Parameters.Add("@YDoc", SqlDbType.Int)
                .Parameters("@YDoc").Direction = ParameterDirection.Output
                .Parameters.Add("@DateNow", SqlDbType.Int)
                .Parameters("@DateNow").Direction = ParameterDirection.Output
                .Parameters.Add("@TimeNow", SqlDbType.VarChar, 5)
                .Parameters("@TimeNow").Direction = ParameterDirection.Output
                .Parameters.Add("@TotQt", SqlDbType.Decimal)
                .Parameters("@TotQt").Direction = ParameterDirection.Output
                .Parameters("@TotQt").Precision = 18
                .Parameters("@TotQt").Scale = 5
                .Parameters.Add("@TotImporto", SqlDbType.Decimal)
                .Parameters("@TotImporto").Direction = ParameterDirection.Output
                .Parameters("@TotImporto").Precision = 18
                .Parameters("@TotImporto").Scale = 5
                .Parameters.Add("@TotRighe", SqlDbType.Int)
                .Parameters("@TotRighe").Direction = ParameterDirection.Output
                .Parameters.Add("@TotColli", SqlDbType.Int)
                .Parameters("@TotColli").Direction = ParameterDirection.Output
                .Parameters.Add("@TotPesoLordo", SqlDbType.Decimal)
                .Parameters("@TotPesoLordo").Direction = ParameterDirection.Output
                .Parameters("@TotPesoLordo").Precision = 18
                .Parameters("@TotPesoLordo").Scale = 5
                .Parameters.Add("@TotPesoNetto", SqlDbType.Decimal)
                .Parameters("@TotPesoNetto").Direction = ParameterDirection.Output
                .Parameters("@TotPesoNetto").Precision = 18
                .Parameters("@TotPesoNetto").Scale = 5
                .Parameters.Add("@RigaIdNext", SqlDbType.Int)
                .Parameters("@RigaIdNext").Direction = ParameterDirection.Output
                .Parameters.Add("@QtResiduo", SqlDbType.Decimal)
                .Parameters("@QtResiduo").Direction = ParameterDirection.Output
                .Parameters("@QtResiduo").Precision = 18
                .Parameters("@QtResiduo").Scale = 5
                ' The call goes through the m_PlusCe wrapper, and every output read below depends
                ' on it having completed.
                m_PlusCe.ExecuteNonQuery(cm)
                GM.Value("DocId") = .Parameters("@DocId").Value
                Anno = .Parameters("@Anno").Value
                YDoc = .Parameters("@YDoc").Value
                DateNow = .Parameters("@DateNow").Value
                ' The server's time comes back as text of up to 5 characters and is used only for
                ' the departure time below.
                TimeNow = .Parameters("@TimeNow").Value.ToString()
                GM.Value("TotQt") = .Parameters("@TotQt").Value
                GM.Value("TotImporto") = .Parameters("@TotImporto").Value
                GM.Value("TotRighe") = .Parameters("@TotRighe").Value
                'Campi aggiornati solo se ricalcolo attivo (T0075 o tabella stati), 
                'altrimenti a giro documento causerebbero problemi (es.TOT QTY = 38,100009918212890625)
                If m_RstApp.RicTotColli Or m_RstCma.RicTotColli Then
                    GM.Value("Colli") = .Parameters("@TotColli").Value
                End If
                If m_RstApp.RicTotPesi Or m_RstCma.RicTotPesi Then
                    GM.Value("PesoLordo") = .Parameters("@TotPesoLordo").Value
                    GM.Value("PesoNetto") = .Parameters("@TotPesoNetto").Value
                End If
                RigaIdNext = .Parameters("@RigaIdNext").Value
                QtResiduo = .Parameters("@QtResiduo").Value
            End With
        End Using
        ' Only the first saved line takes this branch; for example, TpDoc "DDT", JSeqDoc "01" and
        ' YDoc 125 give the caption "INSERIMENTO DDT/01/125". Later lines find the state already
        ' Ready.
        If GM.ProcState = eProcState.Insert Then
            GM.ProcState = eProcState.Ready
            Me.Text = "INSERIMENTO " & m_RstApp.TpDoc + "/" + m_RstApp.JSeqDoc + "/" + YDoc.ToString
        End If
        'Aggiornamento campi del documento in lettura
        If IsGrdRigheEnabled() Then GM.GridRefresh("DocId")
        ' This check runs after the state change above, so the first line of a DDT or FTA document
        ' also sets the departure date and time. The values are the server date and time returned
        ' by the procedure, not the device clock.
        If GM.ProcState = eProcState.Ready And m_PlusCe.DataOraDocAcc And (m_RstApp.TpDoc = "DDT" Or _
                m_RstApp.TpDoc = "FTA") Then
            GM.Value("DPartenza") = DateNow
            GM.Value("OraPartenza") = TimeNow
        End If
        ' This builds a one-line summary of the line just saved: for item "A1", Qt 3, residual 7
        ' and description "Bolt", it reads "A1 - Qty 3 - Res 7 - Bolt", with the numbers formatted
        ' by FormatText.
        GM.Value("CaUltRead") = GM.Value("Ca") + " - Qty " + GM.FormatText(eVarType.VarNumberDecimal, GM.Value("Qt")) + _
                                " - Res " + GM.FormatText(eVarType.VarNumberDecimal, QtResiduo) + " - " + GM.Value("DesArt")
        ' The lot summary is filled only when lots are managed and the item's lot type is not "N".
        ' Otherwise it is cleared, so a previous item's lot does not stay on screen.
        If IsLotti() And GM.Value("TpLotto") <> "N" Then
            GM.Value("YLottoUltRead") = "Lot " + GM.Value("YLotto") + " - Exp " + m_PlusCe.DScadenzaLottoToText(GM, GM.Value("TpLotto"), GM.Value("DSCadenza"))
        Else
            GM.Value("YLottoUltRead") = ""
        End If
        'Reset campi di caricamento riga
        GM.ControlsReset("RigaId", "PesoNettoRig")
        'Proposta articolo successivo se richiesta
        RicercaRigaProposta(RigaIdNext)
    End Sub

    'Ricerca Proposta riga della precedente se riga con causale back-flush
    Private Sub RicercaRigaProposta(ByVal RigaId As Integer)
        ' These hold the proposed line's lot data and are filled only in the preview branch.
        Dim TpLotto As String, YLotto As String, DScadenza As Integer
        ' The exit happens only when proposal loading is on and the form is neither in Insert nor
        ' Ready state. With PropArtPrelOrd off, the preview branch can still run in any state.
        If GM.ProcState <> eProcState.Insert And GM.ProcState <> eProcState.Ready And m_RstApp.PropArtPrelOrd Then Exit Sub
        ' With StArtPrel "R", the next line is only shown as text in CaNext and YLottoNext, and
        ' the entry fields are not touched.
        If m_RstApp.StArtPrel = "R" Then
            ' A RigaId of 0 from the insert procedure means there are no lines left, so a finished
            ' message replaces the preview.
            If RigaId = 0 Then
                GM.Value("CaNext") = "PRELEVAMENTO TERMINATO"
                GM.Value("YLottoNext") = ""
            Else
                Using cmRiga As New SqlCommand
                    Dim Ca As String = "", DesArt As String = "", Marca As String = ""
                    Dim Qt As Decimal = 0
                    TpLotto = ""
                    YLotto = ""
                    DScadenza = 0
                    ' The "P" mode and the line id go to SetCommandRiga, and the item data is read
                    ' straight from the command's parameters once it returns.
                    SetCommandRiga(cmRiga, "P", RigaId, "")
                    With cmRiga
                        Ca = .Parameters("@Ca").Value
                        DesArt = .Parameters("@DesArt").Value
                        Marca = .Parameters("@Marca").Value
                        TpLotto = .Parameters("@TpLotto").Value
                        YLotto = .Parameters("@YLotto").Value
                        DScadenza = .Parameters("@DScadenza").Value
                        Qt = .Parameters("@Qt").Value
                    End With
                    ' For example, item "A1", brand "XY", Qt 5 and description "Bolt" give "A1
                    ' (XY) - Qty 5 - Bolt".
                    GM.Value("CaNext") = Ca + " (" + Marca + ")" + " - Qty " + GM.FormatText(eVarType.VarNumberDecimal, Qt) + " - " + DesArt
                    If IsLotti() And TpLotto <> "N" Then
                        GM.Value("YLottoNext") = "Lot " + YLotto + " - Exp " + m_PlusCe.DScadenzaLottoToText(GM, TpLotto, DScadenza)
                    Else
                        GM.Value("YLottoNext") = ""
                    End If
                End Using
            End If
        End If
        ' This block loads the proposed line into the entry fields. When both settings are on,
        ' SetCommandRiga runs a second time for the same line.
        If m_RstApp.PropArtPrelOrd Then
            If RigaId = 0 Then
                ' The saved color is put back only if one was ever captured; if the field was
                ' never highlighted, it is left as it is.
                If Not m_CaBackColor.IsEmpty Then GM.BackColor("Ca") = m_CaBackColor
            Else
                Using cmRiga As New SqlCommand
                    SetCommandRiga(cmRiga, "P", RigaId, "")
                    'Controllo eventuale articolo con prezzo a zero
                    If m_RstCma.ChkPzInsDoc And cmRiga.Parameters("@PzNetto").Value = 0 And cmRiga.Parameters("@CaId").Value > 0 Then
                        m_PlusCe.MsgBoxErr("Articolo con prezzo a zero", _
                                           "Item with zero price", MsgBoxStyle.OkOnly)
                        Exit Sub
                    End If
                    ' Evidenziazione riga proposta
                    If m_CaBackColor.IsEmpty Then
                        m_CaBackColor = GM.BackColor("Ca")
                    End If
                    GM.BackColor("Ca") = Color.Yellow
                    ' Caricamento dati articolo
                    With cmRiga
                        ' RigaId 0 together with RigaRifId set to the proposed line makes the next
                        ' InserimentoRiga send @RigaId 0 and @RigaRifId equal to this line's id.
                        GM.Value("RigaId") = 0
                        GM.Value("RigaRifId") = RigaId
                        GM.Value("CaId") = .Parameters("@CaId").Value
                        GM.Value("VarId") = .Parameters("@VarId").Value
                        GM.Value("Ca", False) = .Parameters("@Ca").Value
                        GM.Value("DesArt") = .Parameters("@DesArt").Value
                        GM.Value("Um") = .Parameters("@Um").Value
                        GM.Value("TpLotto") = .Parameters("@TpLotto").Value
                        GM.Value("YLotto") = .Parameters("@YLotto").Value
                        GM.Value("DScadenza") = .Parameters("@DScadenza").Value
                        GM.Value("Qt") = .Parameters("@Qt").Value
                        GM.Value("QtEsi") = .Parameters("@QtEsi").Value
                        GM.Value("PzNetto") = .Parameters("@PzNetto").Value
                        ' Calcolo valore Importo 
                        GM.Value("ATotale") = Math.Round(CDbl(.Parameters("@Qt").Value) * CDbl(.Parameters("@PzNetto").Value), m_PlusCe.GetNumberDecimals("V", GM.Value("JValuta")))
                        GM.Value("PesoLordo") = .Parameters("@PesoLordo").Value
                        GM.Value("PesoNetto") = .Parameters("@PesoNetto").Value
                        ' The depot comes from the referenced line only when JDepDaDocRif is set;
                        ' otherwise the document's primary depot JDepPri is used.
                        If m_RstCma.JDepDaDocRif Then
                            GM.Value("JDep") = .Parameters("@JDep").Value
                        Else
                            GM.Value("JDep") = GM.Value("JDepPri")
                        End If
                    End With
                    'Controllo gestione obbligo lotti durante l'inserimento documento (solo se ottimizzato non è
                    'già stato materializzato il record lotto della riga)
                    m_PlusCe.ImpostaControlliLotto(GM)
                End Using
            End If
        End If
    End Sub

End Class
