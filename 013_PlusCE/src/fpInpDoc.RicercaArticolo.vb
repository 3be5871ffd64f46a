' Looks up an article, lot or expiry date entered on the current document row, checks it against
' the referenced order and the configuration flags, then fills the row values or rejects the
' entry, and reads the document totals back from the database. RicercaArticolo is the main path.
' It either loads a reference row when a negative number is entered, or builds a GoArticoloCE from
' the row's keys, runs Ricerca, and passes the result through a chain of checks in which any
' refusal returns Cancel. RicercaLotto and RicercaScadenza repeat the same pattern with GoLottoCE
' for the lot and expiry fields. All three choose the lookup warehouse the same way and rely on
' the shared m_PlusCe, m_RstCma and m_RstApp objects. GetTotali is independent of them and only
' refreshes the totals through a stored procedure.
Imports System.Data.SqlClient
Imports GoMaskCE

Partial Public Class fpInpDoc
    Inherits System.Windows.Forms.Form

#Region " Private Declarations "


    ''' <summary>
    ''' Runs sp_WinCeDoc_GetTotali for the current application and document and copies its output
    ''' parameters into the GM values. Quantity, amount and row count are always overwritten.
    ''' Packages and weights are overwritten only when their recalculation flags are on.
    ''' </summary>
    Private Sub GetTotali()

        ' The Using block disposes the command only. The connection belongs to m_PlusCe and is
        ' left open here.
        Using sc As New SqlCommand("sp_WinCeDoc_GetTotali", m_PlusCe.Connection)

            With sc
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@AppId", SqlDbType.Int)
                .Parameters("@AppId").Direction = ParameterDirection.Input
                .Parameters("@AppId").Value = m_AppId

                .Parameters.Add("@DocId", SqlDbType.Int)
                .Parameters("@DocId").Direction = ParameterDirection.Input
                .Parameters("@DocId").Value = GM.Value("DocId")

                ' Decimal outputs are declared with precision 18 and scale 5 so the returned value
                ' keeps up to five decimal places instead of being sized to a null placeholder.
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

                ' The procedure runs through m_PlusCe rather than sc directly, and the output
                ' parameters only hold values after this call.
                m_PlusCe.ExecuteNonQuery(sc)

            End With

            With sc
                ' An output the procedure leaves unset comes back as DBNull and is copied as is.
                GM.Value("TotQt") = .Parameters("@TotQt").Value
                GM.Value("TotImporto") = .Parameters("@TotImporto").Value
                GM.Value("TotRighe") = .Parameters("@TotRighe").Value
                ' When RicTotColli or RicTotPesi is off, the Colli and weight values keep whatever
                ' they already held.
                If m_RstCma.RicTotColli Then GM.Value("Colli") = .Parameters("@TotColli").Value
                If m_RstCma.RicTotPesi Then
                    GM.Value("PesoLordo") = .Parameters("@TotPesoLordo").Value
                    GM.Value("PesoNetto") = .Parameters("@TotPesoNetto").Value
                End If
            End With

        End Using

    End Sub

    ''' <summary>
    ''' Validates the "Ca" entry and returns Cancel to reject it, OkAndNotExit when the row was
    ''' inserted directly, and Ok otherwise. FocusNextControl is set to "DesArt" or "Qt" when the
    ''' caller should move there, and is left unchanged otherwise.
    ''' </summary>
    Private Function RicercaArticolo(ByRef FocusNextControl As String) As GoMaskCE.GoMaskCE.eValidating

        Dim JDepLotto As String
        Dim MsgIt As String
        Dim MsgEn As String
        Dim Articolo As GoPlusCe.GoArticoloCE
        Dim RigaRifId As Integer

        ' Restores the saved background color of the Ca field, when one was stored, before any new
        ' check runs.
        If Not m_CaBackColor.IsEmpty Then GM.BackColor("Ca") = m_CaBackColor

        ' With ReadDocRifTrp on, a negative number entered in Ca is read as a reference row id,
        ' for example "-125" gives RigaRifId -125. AndAlso keeps the decimal conversion from
        ' running unless both earlier tests are true.
        If m_RstCma.ReadDocRifTrp And IsNumeric(GM.Value("Ca")) AndAlso Convert.ToDecimal(GM.Value("Ca")) < 0 Then

            'Lettura degli articoli in trasporto
            'Articoli inseriti dalle celle in offerta

            RigaRifId = Convert.ToInt32(GM.Value("Ca"))
            ' Ca is cleared before the reference row is loaded so the negative id does not stay in
            ' the field.
            GM.Value("Ca") = ""

            ' Both outcomes return Cancel. Only the False result redraws the function keys first.
            If GetDocRifRiga(CShort(GM.Value("AnnoRifRiga")), CStr(GM.Value("TpDocRif")), CStr(GM.Value("JSeqDocRifRiga")), RigaRifId) Then
                Return GoMaskCE.GoMaskCE.eValidating.Cancel
            Else
                ImpostaTastiFunzioneRiga()
                GM.KeyFunctionRedraw(Me.Name)
                Return GoMaskCE.GoMaskCE.eValidating.Cancel
            End If

        Else

            JDepLotto = ""

            ' The lot warehouse is JDepEsiLotto when lots are active and that code is set,
            ' otherwise JDepPri. Plain And evaluates both sides. RicercaLotto and RicercaScadenza
            ' use the same rule.
            If IsLotti() And m_RstCma.JDepEsiLotto <> "" Then JDepLotto = m_RstCma.JDepEsiLotto Else JDepLotto = GM.Value("JDepPri")

            MsgIt = ""
            MsgEn = ""

            ' The article object gets every search key from the current row. Ricerca fills its
            ' result properties, and the rest of the method reads only from those properties.
            Articolo = New GoPlusCe.GoArticoloCE(m_PlusCe)

            With Articolo

                .HostId = m_HostId
                .AppId = m_AppId

                .DocRifId = CInt(GM.Value("DocRifIdRiga"))
                .JCauMaga = CStr(GM.Value("JCauMaga"))
                .JValuta = CStr(GM.Value("JValuta"))

                .TpConto = CStr(GM.Value("TpConto"))
                ' Account codes are stored as text in the row and parsed to integers through
                ' m_PlusCe.
                .JConto = m_PlusCe.Int32Parse(CStr(GM.Value("JConto")))

                .TpContoDest = CStr(GM.Value("TpContoDest"))
                .JContoDest = m_PlusCe.Int32Parse(CStr(GM.Value("JContoDest")))

                .JListino = CStr(GM.Value("JListino"))
                ' The document date serves as the price date, passed as an integer date.
                .DPrezzo = CInt(GM.Value("DDoc"))

                .JDepKey = JDepLotto
                .CaIdKey = CInt(GM.Value("CaId"))
                .VarIdKey = CInt(GM.Value("VarId"))
                .UmIdKey = CInt(GM.Value("UmId"))
                .CaKey = CStr(GM.Value("Ca"))
                .YLottoKey = CStr(GM.Value("YLotto"))
                .DScadenzaKey = CInt(GM.Value("DScadenza"))

                .Ricerca()

            End With

            ' A RigaRifId of -1 means the article or lot was not matched in order YDocRifRiga.
            ' TpMsgRigaNoOrd picks the reaction: "S" asks with Yes as the default, "N" asks with
            ' No as the default, and any other value only informs and rejects.
            If Articolo.RigaRifId = -1 Then

                MsgIt = "Articolo/Lotto non presente nell'ordine " & GM.Value("YDocRifRiga").ToString & vbCrLf _
                              & "Articolo: " & Articolo.Ca & vbCrLf _
                              & "Lotto: " & Articolo.YLotto & vbCrLf _
                              & "Scadenza: " & m_PlusCe.GoDataToDate(Articolo.DScadenza)

                MsgEn = "Item/Lot not found in the order " & GM.Value("YDocRifRiga").ToString & vbCrLf _
                              & "Item: " & Articolo.Ca & vbCrLf _
                              & "Lot: " & Articolo.YLotto & vbCrLf _
                              & "Expiration date: " & m_PlusCe.GoDataToDate(Articolo.DScadenza)

                Select Case m_RstApp.TpMsgRigaNoOrd

                    Case "S" 'Si
                        ' Answering No clears Ca and rejects the entry. Answering Yes falls
                        ' through to the unlinked row below.
                        If m_PlusCe.MsgBoxErr(MsgIt & " - Proseguo ?", MsgEn & " - Do I go on ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            GM.Value("Ca") = ""
                            Return GoMaskCE.GoMaskCE.eValidating.Cancel
                        End If

                    Case "N" 'No
                        If m_PlusCe.MsgBoxErr(MsgIt & " - Proseguo ?", MsgEn & " - Do I go on ?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                            GM.Value("Ca") = ""
                            Return GoMaskCE.GoMaskCE.eValidating.Cancel
                        End If

                    Case Else
                        m_PlusCe.MsgBoxErr(MsgIt, MsgEn, MsgBoxStyle.OkOnly)
                        GM.Value("Ca") = ""
                        Return GoMaskCE.GoMaskCE.eValidating.Cancel

                End Select

                ' A row accepted without an order match is stored with RigaRifId 0, meaning no
                ' link to an order line.
                GM.Value("RigaRifId") = 0

            Else

                ' With ChkDScadenzaRif on, a matched line whose expiry date differs from the one
                ' on the order line triggers a confirmation.
                If Articolo.RigaRifId <> -1 And m_RstApp.ChkDScadenzaRif And Articolo.DScadenza <> Articolo.DScadenzaRif Then

                    MsgIt = "Data scadenza " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarDate, Articolo.DScadenza) _
                        & " non corrispondente con la data " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarDate, Articolo.DScadenzaRif) _
                        & " presente nell'ordine " & GM.Value("YDocRifRiga").ToString

                    MsgEn = "Expiration date " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarDate, Articolo.DScadenza) _
                        & " not corresponding with the date " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarDate, Articolo.DScadenzaRif) _
                        & " in the order " & GM.Value("YDocRifRiga").ToString

                    ' Same three-way policy as above, but a refusal resets the link to 0 and
                    ' leaves Ca in place.
                    Select Case m_RstApp.TpMsgRigaNoOrd

                        Case "S" 'Si
                            If m_PlusCe.MsgBoxErr(MsgIt & " - Proseguo ?", MsgEn & " - Do I go on ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                GM.Value("RigaRifId") = 0
                                Return GoMaskCE.GoMaskCE.eValidating.Cancel
                            End If

                        Case "N" 'No
                            If m_PlusCe.MsgBoxErr(MsgIt & " - Proseguo ?", MsgEn & " - Do I go on ?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                                GM.Value("RigaRifId") = 0
                                Return GoMaskCE.GoMaskCE.eValidating.Cancel
                            End If

                        Case Else
                            m_PlusCe.MsgBoxErr(MsgIt, MsgEn, MsgBoxStyle.OkOnly)
                            GM.Value("RigaRifId") = 0
                            Return GoMaskCE.GoMaskCE.eValidating.Cancel

                    End Select

                    ' A confirmed expiry mismatch still links the row to the order line found.
                    GM.Value("RigaRifId") = Articolo.RigaRifId

                Else

                    GM.Value("RigaRifId") = Articolo.RigaRifId

                End If

            End If

            ' Any True result from the article's own message check rejects the entry.
            If Articolo.MsgBoxArticolo() Then Return GoMaskCE.GoMaskCE.eValidating.Cancel

            ' The lot message runs only when lots are active, ChkLotto is on, and the lot state is
            ' anything other than Trovato.
            If IsLotti() AndAlso Articolo.ErrLotto <> GoPlusCe.GoLottoCE.eLottoLettoStato.Trovato AndAlso m_RstCma.ChkLotto Then If Articolo.MsgBoxLotto(GM) Then Return GoMaskCE.GoMaskCE.eValidating.Cancel

            ' With ChkPzInsDoc on, a real article (CaId above 0) whose net price is zero is
            ' rejected and Ca is cleared.
            If m_RstCma.ChkPzInsDoc And Articolo.PzNetto = 0 And Articolo.CaId > 0 Then
                m_PlusCe.MsgBoxErr("Articolo con prezzo a zero", "Item with zero price", MsgBoxStyle.OkOnly)
                GM.Value("Ca") = ""
                Return GoMaskCE.GoMaskCE.eValidating.Cancel
            End If

            ' Records whether the offer price was accepted. It is stored in PzOff with the row.
            Dim PzOffOk As Boolean = False

            ' With ChkPzOff on and a price of type "O", the user is asked whether to use the offer
            ' price, with No as the default. Both prices are formatted with the "P" decimals of
            ' the document currency, and Yes replaces PzNetto with PzOfferta.
            If m_RstCma.ChkPzOff And Articolo.TpPrezzo = "O" Then
                If m_PlusCe.MsgBoxErr(
                            "ATTENZIONE - PREZZO IN OFFERTA" & vbCr _
                                & "Prezzo offerta: " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.PzOfferta, m_PlusCe.GetNumberDecimals("P", CStr(GM.Value("JVALUTA"))), True) & vbCr _
                                & "Prezzo normale: " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.PzNetto, m_PlusCe.GetNumberDecimals("P", CStr(GM.Value("JVALUTA"))), True) & vbCr _
                                & "ASSEGNO IL PREZZO IN OFFERTA ?",
                            "SPECIAL PRICE" & vbCr _
                                & "Price: " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.PzOfferta, m_PlusCe.GetNumberDecimals("P", CStr(GM.Value("JVALUTA"))), True) & vbCr _
                                & "Prezzo normale: " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.PzNetto, m_PlusCe.GetNumberDecimals("P", CStr(GM.Value("JVALUTA"))), True) & vbCr _
                                & "DO I SET THE SPECIAL PRICE ?",
                            MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then
                    Articolo.PzNetto = Articolo.PzOfferta
                    PzOffOk = True
                End If
            End If

            ' Copies the lookup results into the row, including any price replaced above.
            With GM
                .Value("CaId") = Articolo.CaId
                .Value("VarId") = Articolo.VarId
                .Value("UmId") = Articolo.UmId
                .Value("TpLotto") = Articolo.TpLotto
                .Value("YLotto", False) = Articolo.YLotto
                .Value("DScadenza", False) = Articolo.DScadenza
                .Value("JImballoPck") = Articolo.JImballoPck
                .Value("PzOff") = PzOffOk
                .Value("Ca", False) = Articolo.Ca
                .Value("DesArt") = Articolo.DesArt
                .Value("JUbiArt") = Articolo.JUbiArt
                .Value("Um") = Articolo.Um
                .Value("QtEsi") = Articolo.QtEsi
                .Value("Qt") = Articolo.Qt
                .Value("PzNetto") = Articolo.PzNetto
                ' The line total is quantity times net price, rounded to the "V" decimals of the
                ' currency. For example, Qt 3 × PzNetto 1.333 = 3.999, which gives 4.00 with two
                ' decimals.
                .Value("ATotale") = Math.Round(CDbl(Articolo.Qt) * CDbl(Articolo.PzNetto), m_PlusCe.GetNumberDecimals("V", .Value("JValuta")))
                .Value("PesoLordoRig") = Articolo.PesoLordo
                .Value("PesoNettoRig") = Articolo.PesoNetto
                .Value("GgPreScadenza") = Articolo.GgPreScadenza
                .Value("GgPreScadenzaCar") = Articolo.GgPreScadenzaCar
            End With

            ' The expiry-days message runs only after the new lot and expiry values are in the
            ' row.
            If IsLotti() Then MsgBoxGgScadenzaLotto()

            ' With JDepDaDocRif on, the warehouse comes from the article result when it is not
            ' empty, otherwise from JDepPri.
            If m_RstCma.JDepDaDocRif Then GM.Value("JDep") = IIf(Articolo.JDep <> "", Articolo.JDep, GM.Value("JDepPri")) Else GM.Value("JDep") = GM.Value("JDepPri")

            ' Lot controls are set up after the lot, expiry and warehouse values are final.
            Call m_PlusCe.ImpostaControlliLotto(GM)

            ' The automatic steps below run only when CompleteRead is true. Otherwise the method
            ' returns Ok with focus unchanged.
            If Articolo.CompleteRead Then

                ' With InsCaRem on, CaId values of -4 or lower send focus to the description.
                If m_RstApp.InsCaRem And Articolo.CaId <= -4 Then

                    'Articoli senza K - Salto al campo Descrizione

                    FocusNextControl = "DesArt"

                Else

                    ' When quantity cannot be edited, or TpConfPrelOrd is "1", the row is inserted
                    ' immediately without asking for a quantity.
                    If Not IsQtEnabled() Or m_RstApp.TpConfPrelOrd = "1" Then

                        ' A non-zero RigaRifId counts as True under implicit conversion, so only
                        ' rows linked to an order line take this branch.
                        If GM.Value("RigaRifId") Then

                            'Articoli da ordine

                            If Articolo.QtMul <> 0 And Articolo.Qt < Articolo.QtMul Then
                                ' This is a warning only and does not reject. For example, QtMul
                                ' 12 with Qt 5 reports 5 pieces against a carton of 12.
                                m_PlusCe.MsgBoxErr(
                                            "ATTENZIONE QUANTITA'" & vbCrLf _
                                                & "Ho inserito " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.Qt, 0) & " pezzo/i" & vbCrLf _
                                                & "Il cartone contiene " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.QtMul, 0) & " pezzi",
                                            "ATTENTION QUANTITY" & vbCrLf _
                                                & "I've inserted " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.Qt, 0) & " pieces" & vbCrLf _
                                                & "Il cartone contiene " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.QtMul, 0) & " pezzi", MsgBoxStyle.OkOnly
                                            )
                            End If
                            ' A second, independent warning is shown when the quantity exceeds the
                            ' remaining order quantity, for example Qt 12 against QtRif 10. It
                            ' also requires QtMul to be non-zero, and both warnings can appear.
                            If Articolo.QtMul <> 0 And Articolo.Qt > Articolo.QtRif Then m_PlusCe.MsgBoxErr(
                                            "ATTENZIONE QUANTITA'" & vbCrLf _
                                                & "Ho inserito " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.Qt, 0) & " pezzo/i" & vbCrLf _
                                                & "Il residuo ordine è " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.QtRif, 0) & " pezzi",
                                            "ATTENTION QUANTITY" & vbCrLf _
                                                & "I've inserted " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.Qt, 0) & " pieces" & vbCrLf _
                                                & "The residual order is " & GM.FormatText(GoMaskCE.GoMaskCE.eVarType.VarNumberDecimal, Articolo.QtRif, 0) & " pieces", MsgBoxStyle.OkOnly
                                            )
                        Else

                            'Articoli non da ordine

                            If Articolo.QtMul > 1 Then
                                ' Rows not from an order default to the carton multiple when it is
                                ' above 1, for example QtMul 6 gives 6, while QtMul 0 or 1 gives
                                ' 1.
                                GM.Value("Qt") = Articolo.QtMul
                            Else
                                GM.Value("Qt") = 1
                            End If

                        End If

                        'Controllo esistenza

                        If ControlloEsistenza() Then
                            ' When ControlloEsistenza returns True, Ca is cleared and the entry is
                            ' rejected before anything is inserted.
                            GM.Value("Ca") = ""
                            Return GoMaskCE.GoMaskCE.eValidating.Cancel
                        Else
                            ' The total is recomputed because Qt may have been replaced after the
                            ' first calculation.
                            GM.Value("ATotale") = Math.Round(CDbl(GM.Value("Qt")) * CDbl(GM.Value("PzNetto")), m_PlusCe.GetNumberDecimals("V", CStr(GM.Value("JValuta"))))
                        End If

                        ' The row is inserted and a confirmation beep plays. OkAndNotExit then
                        ' signals that validation passed after the insert.
                        InserimentoRiga()
                        m_PlusCe.PlayBeep(GoPlusCe.PlayBeepTypes.PlayBeepOk)

                        Return GoMaskCE.GoMaskCE.eValidating.OkAndNotExit

                    Else

                        ' Otherwise the user types the quantity next.
                        FocusNextControl = "Qt"

                    End If

                End If

            End If

        End If

        ' Reached when the read was incomplete or focus was redirected, leaving the row in place
        ' for further input.
        Return GoMaskCE.GoMaskCE.eValidating.Ok

    End Function

    ''' <summary>
    ''' Validates the YLotto entry with GoLottoCE. It applies the same not-found policy as the
    ''' article lookup but clears YLotto instead of Ca, and it writes the lot and expiry back only
    ''' when the lot is found.
    ''' </summary>
    Private Function RicercaLotto() As GoMaskCE.GoMaskCE.eValidating

        Dim JDepLotto As String
        Dim Lotto As GoPlusCe.GoLottoCE
        Dim MsgIt As String
        Dim MsgEn As String

        JDepLotto = ""

        If IsLotti() And m_RstCma.JDepEsiLotto <> "" Then JDepLotto = m_RstCma.JDepEsiLotto Else JDepLotto = GM.Value("JDepPri")

        MsgIt = ""
        MsgEn = ""

        Lotto = New GoPlusCe.GoLottoCE(m_PlusCe)

        With Lotto

            .HostId = m_HostId
            .AppId = m_AppId
            .DocRifId = CInt(GM.Value("DocRifIdRiga"))

            ' The document date serves as the stock date for the lot lookup.
            .DEsi = CInt(GM.Value("DDoc"))
            .JCauMaga = GM.Value("JCauMaga")
            .JDep = JDepLotto
            .CaId = CInt(GM.Value("CaId"))
            .VarId = CInt(GM.Value("VarId"))
            .UmId = CInt(GM.Value("UmId"))
            .YLottoKey = CStr(GM.Value("YLotto"))
            .Ricerca()

        End With

        ' A RigaRifId of -1 means the lot is not in order YDocRifRiga. "S", "N" and any other
        ' TpMsgRigaNoOrd value behave as in RicercaArticolo.
        If Lotto.RigaRifId = -1 Then

            MsgIt = "Lotto non presente nell'ordine " & GM.Value("YDocRifRiga").ToString & vbCrLf _
                             & "Lotto: " & Lotto.YLotto & vbCrLf _
                             & "Scadenza: " & m_PlusCe.GoDataToDate(Lotto.DScadenza)

            MsgEn = "Lot not found in the order " & GM.Value("YDocRifRiga").ToString & vbCrLf _
                             & "Lot: " & Lotto.YLotto & vbCrLf _
                             & "Expiration date: " & m_PlusCe.GoDataToDate(Lotto.DScadenza)

            Select Case m_RstApp.TpMsgRigaNoOrd

                Case "S" 'Si
                    If m_PlusCe.MsgBoxErr(MsgIt & " - Proseguo ?", MsgEn & " - Do I go on ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        GM.Value("YLotto") = ""
                        Return GoMaskCE.GoMaskCE.eValidating.Cancel
                    End If

                Case "N" 'No
                    If m_PlusCe.MsgBoxErr(MsgIt & " - Proseguo ?", MsgEn & " - Do I go on ?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
                        GM.Value("YLotto") = ""
                        Return GoMaskCE.GoMaskCE.eValidating.Cancel
                    End If

                Case Else
                    m_PlusCe.MsgBoxErr(MsgIt, MsgEn, MsgBoxStyle.OkOnly)
                    GM.Value("YLotto") = ""
                    Return GoMaskCE.GoMaskCE.eValidating.Cancel

            End Select

            ' A lot accepted without an order match unlinks the row.
            GM.Value("RigaRifId") = 0

        ElseIf GM.Value("RigaRifId") = 0 Then

            ' The lot's order line is taken only when the row has no link yet, so a link set by
            ' the article lookup is kept.
            GM.Value("RigaRifId") = Lotto.RigaRifId

        End If

        ' When ChkLotto is off, a lot that was not found still returns Ok and the row values are
        ' left unchanged.
        If Lotto.ErrLotto <> GoPlusCe.GoLottoCE.eLottoLettoStato.Trovato Then

            If m_RstCma.ChkLotto Then If Lotto.MsgBoxLotto() Then Return GoMaskCE.GoMaskCE.eValidating.Cancel

        Else

            ' A found lot replaces the entered values with the lot and expiry returned by the
            ' lookup.
            With GM
                .Value("YLotto") = Lotto.YLotto
                .Value("DScadenza") = Lotto.DScadenza
            End With

            MsgBoxGgScadenzaLotto()

        End If

        Return GoMaskCE.GoMaskCE.eValidating.Ok

    End Function

    ''' <summary>
    ''' Checks the lot and expiry pair without matching any order line. Neither HostId, DocRifId nor
    ''' JCauMaga is set, and no row values are written.
    ''' </summary>
    Private Function RicercaScadenza() As GoMaskCE.GoMaskCE.eValidating

        Dim JDepLotto As String

        JDepLotto = ""

        If IsLotti() And m_RstCma.JDepEsiLotto <> "" Then JDepLotto = m_RstCma.JDepEsiLotto Else JDepLotto = GM.Value("JDepPri")

        Dim Lotto As New GoPlusCe.GoLottoCE(m_PlusCe)

        With Lotto

            .AppId = m_AppId
            .DEsi = CInt(GM.Value("DDoc"))
            .JDep = JDepLotto
            .CaId = CInt(GM.Value("CaId"))
            .VarId = CInt(GM.Value("VarId"))
            .UmId = CInt(GM.Value("UmId"))
            .YLottoKey = CStr(GM.Value("YLotto"))
            ' The expiry date is passed as an integer date key together with the lot.
            .DScadenzaKey = CInt(GM.Value("DScadenza"))
            .Ricerca()

        End With

        If Lotto.ErrLotto <> GoPlusCe.GoLottoCE.eLottoLettoStato.Trovato Then

            If m_RstCma.ChkLotto Then
                ' The lot message is shown before the expiry message, and a True result from
                ' either one rejects the entry.
                If Lotto.MsgBoxLotto Then Return GoMaskCE.GoMaskCE.eValidating.Cancel
                If Lotto.MsgBoxScadenza(GM) Then Return GoMaskCE.GoMaskCE.eValidating.Cancel
            End If

        Else

            ' A valid pair only triggers the expiry-days message.
            MsgBoxGgScadenzaLotto()

        End If

        Return GoMaskCE.GoMaskCE.eValidating.Ok

    End Function


#End Region

End Class
