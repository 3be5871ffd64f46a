' Builds and runs the stored-procedure calls this form uses to read a document header and a
' document row, to cancel or confirm leaving a document, and to create or clear a host's multiple
' order selection. It also holds two checks on the current row: one warns about an expiring lot
' and one about insufficient stock. Inputs come from the host and application ids, the settings
' objects m_RstApp and m_RstCma, and the current fields of the mask GM. Results come back in
' output parameters that the caller reads from the command after it runs. The two Boolean
' functions share one convention: True means stop (stay on the form or refuse the row) and False
' means go on.
Imports System.Data.SqlClient
Imports GoMaskCE

Partial Public Class fpInpDoc : Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills the caller's command with every input and output of sp_WinCeDoc_GetDoc and executes
    ''' it, so the header values can then be read from Command.Parameters. Each call adds the whole
    ''' parameter set, so the command passed in should have an empty parameter collection; otherwise
    ''' the names would appear twice.
    ''' </summary>
    Private Sub SetCommandGetDoc(ByRef Command As SqlCommand, ByVal TpRead As String _
                                 , ByVal Anno As Int16, ByVal TpDoc As String, ByVal JSeqDoc As String _
                                 , ByVal YDoc As Integer)

        With Command
            ' Uses the shared connection held by m_PlusCe, so no connection is opened or closed
            ' here.
            .Connection = m_PlusCe.Connection
            .CommandText = "sp_WinCeDoc_GetDoc"
            .CommandType = CommandType.StoredProcedure

            ' HostId and AppId scope the lookup to this host and application, the same pair that
            ' CreaSelezioneMultiplaOrdini sends.
            .Parameters.Add("@HostId", SqlDbType.Char, 12)
            .Parameters("@HostId").Direction = ParameterDirection.Input
            .Parameters("@HostId").Value = m_HostId

            .Parameters.Add("@AppId", SqlDbType.Int)
            .Parameters("@AppId").Direction = ParameterDirection.Input
            .Parameters("@AppId").Value = m_AppId

            ' TpRead is passed through unchanged as a single character, so its meaning is decided
            ' by the stored procedure, not here.
            .Parameters.Add("@TpRead", SqlDbType.Char, 1)
            .Parameters("@TpRead").Direction = ParameterDirection.Input
            .Parameters("@TpRead").Value = TpRead

            .Parameters.Add("@AnnoIn", SqlDbType.SmallInt)
            .Parameters("@AnnoIn").Direction = ParameterDirection.Input
            .Parameters("@AnnoIn").Value = Anno

            .Parameters.Add("@TpDocIn", SqlDbType.Char, 3)
            .Parameters("@TpDocIn").Direction = ParameterDirection.Input
            .Parameters("@TpDocIn").Value = TpDoc

            .Parameters.Add("@JSeqDocIn", SqlDbType.VarChar, 3)
            .Parameters("@JSeqDocIn").Direction = ParameterDirection.Input
            .Parameters("@JSeqDocIn").Value = JSeqDoc

            .Parameters.Add("@YDocIn", SqlDbType.Int)
            .Parameters("@YDocIn").Direction = ParameterDirection.Input
            .Parameters("@YDocIn").Value = YDoc

            ' From here on every parameter is an output. Text outputs carry an explicit size
            ' because SqlClient refuses variable-length output parameters whose size is left at
            ' zero.
            .Parameters.Add("@Exists", SqlDbType.Bit)
            .Parameters("@Exists").Direction = ParameterDirection.Output
            .Parameters.Add("@DocId", SqlDbType.Int)
            .Parameters("@DocId").Direction = ParameterDirection.Output
            .Parameters.Add("@Anno", SqlDbType.SmallInt)
            .Parameters("@Anno").Direction = ParameterDirection.Output
            .Parameters.Add("@JSeqDoc", SqlDbType.VarChar, 3)
            .Parameters("@JSeqDoc").Direction = ParameterDirection.Output
            .Parameters.Add("@YDoc", SqlDbType.Int)
            .Parameters("@YDoc").Direction = ParameterDirection.Output
            .Parameters.Add("@DocRifId", SqlDbType.Int)
            .Parameters("@DocRifId").Direction = ParameterDirection.Output
            .Parameters.Add("@AnnoRif", SqlDbType.SmallInt)
            .Parameters("@AnnoRif").Direction = ParameterDirection.Output
            .Parameters.Add("@TpDocRif", SqlDbType.Char, 3)
            .Parameters("@TpDocRif").Direction = ParameterDirection.Output
            .Parameters.Add("@JSeqDocRif", SqlDbType.VarChar, 3)
            .Parameters("@JSeqDocRif").Direction = ParameterDirection.Output
            .Parameters.Add("@YDocRif", SqlDbType.Int)
            .Parameters("@YDocRif").Direction = ParameterDirection.Output
            .Parameters.Add("@JCauMaga", SqlDbType.VarChar, 4)
            .Parameters("@JCauMaga").Direction = ParameterDirection.Output
            .Parameters.Add("@JDepPri", SqlDbType.VarChar, 4)
            .Parameters("@JDepPri").Direction = ParameterDirection.Output
            .Parameters.Add("@JDepSec", SqlDbType.VarChar, 4)
            .Parameters("@JDepSec").Direction = ParameterDirection.Output
            .Parameters.Add("@CommessaId", SqlDbType.Int)
            .Parameters("@CommessaId").Direction = ParameterDirection.Output
            .Parameters.Add("@AnnoCommessa", SqlDbType.SmallInt)
            .Parameters("@AnnoCommessa").Direction = ParameterDirection.Output
            .Parameters.Add("@JSeqCommessa", SqlDbType.VarChar, 3)
            .Parameters("@JSeqCommessa").Direction = ParameterDirection.Output
            .Parameters.Add("@YCommessa", SqlDbType.Int)
            .Parameters("@YCommessa").Direction = ParameterDirection.Output
            .Parameters.Add("@TpConto", SqlDbType.Char, 1)
            .Parameters("@TpConto").Direction = ParameterDirection.Output
            .Parameters.Add("@JConto", SqlDbType.Int)
            .Parameters("@JConto").Direction = ParameterDirection.Output
            .Parameters.Add("@TpContoDest", SqlDbType.Char, 1)
            .Parameters("@TpContoDest").Direction = ParameterDirection.Output
            .Parameters.Add("@JContoDest", SqlDbType.Int)
            .Parameters("@JContoDest").Direction = ParameterDirection.Output
            .Parameters.Add("@JRecapito", SqlDbType.Int)
            .Parameters("@JRecapito").Direction = ParameterDirection.Output
            .Parameters.Add("@RagSocRec", SqlDbType.VarChar, 50)
            .Parameters("@RagSocRec").Direction = ParameterDirection.Output
            .Parameters.Add("@IndirizzoRec", SqlDbType.VarChar, 50)
            .Parameters("@IndirizzoRec").Direction = ParameterDirection.Output
            .Parameters.Add("@CapRec", SqlDbType.VarChar, 10)
            .Parameters("@CapRec").Direction = ParameterDirection.Output
            .Parameters.Add("@CittaRec", SqlDbType.VarChar, 50)
            .Parameters("@CittaRec").Direction = ParameterDirection.Output
            .Parameters.Add("@ProvinciaRec", SqlDbType.VarChar, 2)
            .Parameters("@ProvinciaRec").Direction = ParameterDirection.Output
            .Parameters.Add("@JValuta", SqlDbType.VarChar, 3)
            .Parameters("@JValuta").Direction = ParameterDirection.Output
            .Parameters.Add("@JListino", SqlDbType.VarChar, 4)
            .Parameters("@JListino").Direction = ParameterDirection.Output
            .Parameters.Add("@JAgente", SqlDbType.Int)
            .Parameters("@JAgente").Direction = ParameterDirection.Output
            .Parameters.Add("@JIva", SqlDbType.VarChar, 4)
            .Parameters("@JIva").Direction = ParameterDirection.Output
            .Parameters.Add("@JCompilatore", SqlDbType.VarChar, 4)
            .Parameters("@JCompilatore").Direction = ParameterDirection.Output
            .Parameters.Add("@JPreparatore", SqlDbType.VarChar, 4)
            .Parameters("@JPreparatore").Direction = ParameterDirection.Output
            .Parameters.Add("@JPagamento", SqlDbType.VarChar, 6)
            .Parameters("@JPagamento").Direction = ParameterDirection.Output
            .Parameters.Add("@JBanca", SqlDbType.Int)
            .Parameters("@JBanca").Direction = ParameterDirection.Output
            .Parameters.Add("@JVettore", SqlDbType.Int)
            .Parameters("@JVettore").Direction = ParameterDirection.Output
            .Parameters.Add("@JSpedizione", SqlDbType.VarChar, 3)
            .Parameters("@JSpedizione").Direction = ParameterDirection.Output
            .Parameters.Add("@JPorto", SqlDbType.VarChar, 3)
            .Parameters("@JPorto").Direction = ParameterDirection.Output
            .Parameters.Add("@JImballo", SqlDbType.VarChar, 3)
            .Parameters("@JImballo").Direction = ParameterDirection.Output
            .Parameters.Add("@Colli", SqlDbType.Int)
            .Parameters("@Colli").Direction = ParameterDirection.Output
            ' Decimal outputs get precision 18 and scale 5 so the returned value keeps five
            ' decimal places; with the default scale of zero the fractional part would be cut off.
            .Parameters.Add("@PesoLordo", SqlDbType.Decimal)
            .Parameters("@PesoLordo").Direction = ParameterDirection.Output
            .Parameters("@PesoLordo").Precision = 18
            .Parameters("@PesoLordo").Scale = 5
            .Parameters.Add("@PesoNetto", SqlDbType.Decimal)
            .Parameters("@PesoNetto").Direction = ParameterDirection.Output
            .Parameters("@PesoNetto").Precision = 18
            .Parameters("@PesoNetto").Scale = 5
            .Parameters.Add("@DPartenza", SqlDbType.Int)
            .Parameters("@DPartenza").Direction = ParameterDirection.Output
            .Parameters.Add("@OraPartenza", SqlDbType.VarChar, 5)
            .Parameters("@OraPartenza").Direction = ParameterDirection.Output
            .Parameters.Add("@Note", SqlDbType.VarChar, 100)
            .Parameters("@Note").Direction = ParameterDirection.Output
            .Parameters.Add("@Evaso", SqlDbType.Bit)
            .Parameters("@Evaso").Direction = ParameterDirection.Output
            .Parameters.Add("@StDoc", SqlDbType.Bit)
            .Parameters("@StDoc").Direction = ParameterDirection.Output
            .Parameters.Add("@StFat", SqlDbType.Bit)
            .Parameters("@StFat").Direction = ParameterDirection.Output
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
            .Parameters.Add("@SetCauMaga", SqlDbType.Bit)
            .Parameters("@SetCauMaga").Direction = ParameterDirection.Output
            .Parameters.Add("@RigaIdNext", SqlDbType.Int)
            .Parameters("@RigaIdNext").Direction = ParameterDirection.Output
            .Parameters.Add("@SpeRecapito", SqlDbType.Bit)
            .Parameters("@SpeRecapito").Direction = ParameterDirection.Output

            ' Executes through m_PlusCe rather than calling the command directly, so any wrapping
            ' done there also applies to this call.
            m_PlusCe.ExecuteNonQuery(Command)
        End With

    End Sub

    ''' <summary>
    ''' Fills the caller's command for sp_WinCeDoc_GetRiga and executes it. The command reads one
    ''' document row chosen by TpRiga, RigaId and YLotto, and the row's values are then read from
    ''' the output parameters. As with SetCommandGetDoc, the command should arrive without
    ''' parameters.
    ''' </summary>
    Private Sub SetCommandRiga(ByRef Command As SqlCommand, ByVal TpRiga As String, ByVal RigaId As Integer, ByVal YLotto As String)
        With Command
            .Connection = m_PlusCe.Connection
            .CommandText = "sp_WinCeDoc_GetRiga"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@TpRiga", SqlDbType.Char, 1)
            .Parameters("@TpRiga").Direction = ParameterDirection.Input
            .Parameters("@TpRiga").Value = TpRiga

            .Parameters.Add("@RigaId", SqlDbType.Int)
            .Parameters("@RigaId").Direction = ParameterDirection.Input
            .Parameters("@RigaId").Value = RigaId

            ' The document id is not an argument; it is taken from the DocId field of the mask, so
            ' the header must already be loaded before a row is read.
            .Parameters.Add("@DocId", SqlDbType.Int)
            .Parameters("@DocId").Direction = ParameterDirection.Input
            .Parameters("@DocId").Value = GM.Value("DocId", True, -1, "")

            .Parameters.Add("@YLottoKey", SqlDbType.VarChar, 30)
            .Parameters("@YLottoKey").Direction = ParameterDirection.Input
            .Parameters("@YLottoKey").Value = YLotto

            ' The depot key sent is the primary depot (JDepPri) currently in the mask, not a depot
            ' chosen for the row.
            .Parameters.Add("@JDepKey", SqlDbType.VarChar, 4)
            .Parameters("@JDepKey").Direction = ParameterDirection.Input
            .Parameters("@JDepKey").Value = GM.Value("JDepPri", True, -1, "")

            ' RigaOutId and RigaRifId come back as separate outputs, so the caller can tell the
            ' row that was found from the row it refers to.
            .Parameters.Add("@RigaOutId", SqlDbType.Int)
            .Parameters("@RigaOutId").Direction = ParameterDirection.Output
            .Parameters.Add("@RigaRifId", SqlDbType.Int)
            .Parameters("@RigaRifId").Direction = ParameterDirection.Output

            .Parameters.Add("@JDep", SqlDbType.VarChar, 4)
            .Parameters("@JDep").Direction = ParameterDirection.Output
            .Parameters.Add("@CaId", SqlDbType.Int)
            .Parameters("@CaId").Direction = ParameterDirection.Output
            .Parameters.Add("@VarId", SqlDbType.Int)
            .Parameters("@VarId").Direction = ParameterDirection.Output
            .Parameters.Add("@Ca", SqlDbType.VarChar, 30)
            .Parameters("@Ca").Direction = ParameterDirection.Output
            .Parameters.Add("@DesArt", SqlDbType.VarChar, 512)
            .Parameters("@DesArt").Direction = ParameterDirection.Output
            .Parameters.Add("@Um", SqlDbType.VarChar, 3)
            .Parameters("@Um").Direction = ParameterDirection.Output
            .Parameters.Add("@TpLotto", SqlDbType.Char, 1)
            .Parameters("@TpLotto").Direction = ParameterDirection.Output
            .Parameters.Add("@YLotto", SqlDbType.VarChar, 30)
            .Parameters("@YLotto").Direction = ParameterDirection.Output
            .Parameters.Add("@DScadenza", SqlDbType.Int)
            .Parameters("@DScadenza").Direction = ParameterDirection.Output
            ' Quantities, price, amount and weights use the same 18,5 precision and scale as the
            ' header decimals so the five decimal places survive.
            .Parameters.Add("@Qt", SqlDbType.Decimal)
            .Parameters("@Qt").Direction = ParameterDirection.Output
            .Parameters("@Qt").Precision = 18
            .Parameters("@Qt").Scale = 5
            .Parameters.Add("@QtEsi", SqlDbType.Decimal)
            .Parameters("@QtEsi").Direction = ParameterDirection.Output
            .Parameters("@QtEsi").Precision = 18
            .Parameters("@QtEsi").Scale = 5
            .Parameters.Add("@PzNetto", SqlDbType.Decimal)
            .Parameters("@PzNetto").Direction = ParameterDirection.Output
            .Parameters("@PzNetto").Precision = 18
            .Parameters("@PzNetto").Scale = 5
            .Parameters.Add("@ATotale", SqlDbType.Decimal)
            .Parameters("@ATotale").Direction = ParameterDirection.Output
            .Parameters("@ATotale").Precision = 18
            .Parameters("@ATotale").Scale = 5
            .Parameters.Add("@PesoLordo", SqlDbType.Decimal)
            .Parameters("@PesoLordo").Direction = ParameterDirection.Output
            .Parameters("@PesoLordo").Precision = 18
            .Parameters("@PesoLordo").Scale = 5
            .Parameters.Add("@PesoNetto", SqlDbType.Decimal)
            .Parameters("@PesoNetto").Direction = ParameterDirection.Output
            .Parameters("@PesoNetto").Precision = 18
            .Parameters("@PesoNetto").Scale = 5
            .Parameters.Add("@Marca", SqlDbType.VarChar, 3)
            .Parameters("@Marca").Direction = ParameterDirection.Output

            m_PlusCe.ExecuteNonQuery(Command)
        End With

    End Sub

    ''' <summary>
    ''' Decides whether the form may close. It returns True to keep the form open when the user
    ''' declines, and False after the leftovers have been cleared by CancellaResiduo.
    ''' </summary>
    Private Function ControlloUscitaDocumento() As Boolean
        ' The mask value is used directly as the condition, so any non-zero DocId counts as a
        ' document already on the server, while zero skips the prompts.
        If GM.Value("DocId", True, -1, "") Then
            ' Only the Update and ModifyRow states prompt; in any other state the exit goes
            ' straight to CancellaResiduo.
            Select Case GM.ProcState
                Case GoMaskCE.GoMaskCE.eProcState.Update
                    ' DefaultButton2 makes No the default, so an accidental confirm keeps the user
                    ' on the form instead of cancelling the document.
                    If m_PlusCe.MsgBoxStd("Il documento è già stato inserito nel sistema. Sei sicuro di voler uscire ?" _
                                         , "The document has already been inserted into the system. Are you sure to want to quit ?" _
                                         , MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then Return True

                    Dim Annullato As Boolean
                    ' The command is built inline in a Using block so it is disposed after the
                    ' cancel call. The @Annullato output reports whether the server actually
                    ' cancelled the document.
                    Using Command As SqlCommand = New SqlCommand("sp_WinCeDoc_Annulla", m_PlusCe.Connection)
                        With Command
                            .CommandType = CommandType.StoredProcedure
                            .Parameters.Add("@DocId", SqlDbType.Int)
                            .Parameters("@DocId").Direction = ParameterDirection.Input
                            .Parameters("@DocId").Value = GM.Value("DocId", True, -1, "")

                            .Parameters.Add("@Annullato", SqlDbType.Bit)
                            .Parameters("@Annullato").Direction = ParameterDirection.Output

                            m_PlusCe.ExecuteNonQuery(Command)

                            Annullato = .Parameters("@Annullato").Value

                        End With
                    End Using

                    ' The failure message is shown only when m_RstApp.YDocEquRif is False. When it
                    ' is True, an uncancelled document is accepted without comment and the exit
                    ' still continues.
                    If m_RstApp.YDocEquRif = False And Annullato = False Then
                        m_PlusCe.MsgBoxStd("Il documento non è stato annullato" _
                                           , "The document has not been canceled", MsgBoxStyle.OkOnly)
                    End If
                ' For a document being modified there is no server call; the user only confirms,
                ' with No as the default again.
                Case GoMaskCE.GoMaskCE.eProcState.ModifyRow
                    If m_PlusCe.MsgBoxStd("Il documento è già stato modificato nel sistema. Sei sicuro di voler uscire ?" _
                                         , "The document has already been modified into the system. Are you sure to want to quit ?" _
                                         , MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then Return True
            End Select
        End If

        ' Runs on every path that allows the exit, including when DocId is zero.
        CancellaResiduo()

        Return False
    End Function

    ''' <summary>
    ''' Registers the document and the customer account and delivery address from the mask with
    ''' sp_WinCeDocSel_Crea, keyed by host and application. It does nothing when multiple order
    ''' selection (m_SelMulOrd) is off.
    ''' </summary>
    Private Sub CreaSelezioneMultiplaOrdini(ByVal DocId As Integer)
        If m_SelMulOrd = False Then Return
        Using Command As SqlCommand = New SqlCommand("sp_WinCeDocSel_Crea", m_PlusCe.Connection)
            With Command
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@HostId", SqlDbType.Char, 12)
                .Parameters("@HostId").Direction = ParameterDirection.Input
                .Parameters("@HostId").Value = m_HostId

                .Parameters.Add("@AppId", SqlDbType.Int)
                .Parameters("@AppId").Direction = ParameterDirection.Input
                .Parameters("@AppId").Value = m_AppId

                .Parameters.Add("@DocId", SqlDbType.Int)
                .Parameters("@DocId").Direction = ParameterDirection.Input
                .Parameters("@DocId").Value = DocId

                ' Account type, account and delivery address are read from the mask at call time,
                ' so they must be set before this is called.
                .Parameters.Add("@TpConto", SqlDbType.Char, 1)
                .Parameters("@TpConto").Direction = ParameterDirection.Input
                .Parameters("@TpConto").Value = GM.Value("TpConto", True, -1, "")

                .Parameters.Add("@JConto", SqlDbType.Int)
                .Parameters("@JConto").Direction = ParameterDirection.Input
                .Parameters("@JConto").Value = GM.Value("JConto", True, -1, "")

                .Parameters.Add("@JRecapito", SqlDbType.Int)
                .Parameters("@JRecapito").Direction = ParameterDirection.Input
                .Parameters("@JRecapito").Value = GM.Value("JRecapito", True, -1, "")

                m_PlusCe.ExecuteNonQuery(Command)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Clears the multiple selection for this host by HostId only, unlike the create call, which
    ''' also sends AppId and DocId. It is skipped when m_SelMulOrd is off.
    ''' </summary>
    Private Sub CancellaSelezioneMultiplaOrdini()
        If m_SelMulOrd = False Then Return
        Using Command As SqlCommand = New SqlCommand("sp_WinCeDocSel_Del", m_PlusCe.Connection)
            With Command
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@HostId", SqlDbType.Char, 12)
                .Parameters("@HostId").Direction = ParameterDirection.Input
                .Parameters("@HostId").Value = m_HostId

                m_PlusCe.ExecuteNonQuery(Command)
            End With
        End Using

    End Sub

    ''' <summary>
    ''' Warns, without blocking, when the current row's lot expires within a threshold of days from
    ''' the document date.
    ''' </summary>
    Private Sub MsgBoxGgScadenzaLotto()
        ' The whole check is governed by the ChkScadLotto setting of m_RstCma.
        If m_RstCma.ChkScadLotto = False Then Exit Sub

        Dim TpLotto As String, n As Integer
        Dim DScadenza As Integer
        Dim GgScadenza As System.Int16
        TpLotto = GM.Value("TpLotto", True, -1, "")
        DScadenza = GM.Value("DScadenza", True, -1, "")

        ' Lot types N, T and M are excluded, and so is a row with no expiry date (DScadenza of
        ' zero).
        If TpLotto = "N" Then Exit Sub
        If TpLotto = "T" Then Exit Sub
        If TpLotto = "M" Then Exit Sub
        If DScadenza = 0 Then Exit Sub

        ' The threshold depends on the lot operation sign. When OpLotti is "+" the
        ' GgPreScadenzaCar field is used; otherwise GgPreScadenza is used. Each applies only when
        ' it is greater than zero, and the fallback is the GgScadLotto setting.
        If m_RstCma.OpLotti = "+" And GM.Value("GgPreScadenzaCar", True, -1, "") > 0 Then
            GgScadenza = GM.Value("GgPreScadenzaCar", True, -1, "")
        ElseIf m_RstCma.OpLotti <> "+" And GM.Value("GgPreScadenza", True, -1, "") > 0 Then
            GgScadenza = GM.Value("GgPreScadenza", True, -1, "")
        Else
            GgScadenza = m_RstCma.GgScadLotto
        End If

        ' Both dates are stored as integers and go through GoDataToDate before DateDiff counts
        ' whole days from the document date to the expiry date. For example, a document dated ten
        ' days before expiry gives n = 10.
        n = DateDiff(DateInterval.Day, m_PlusCe.GoDataToDate(GM.Value("DDoc", True, -1, "")), m_PlusCe.GoDataToDate(DScadenza))
        ' With n = 10 and a threshold of 15 the warning shows "Mancano 10 giorni". A lot that has
        ' already expired gives a negative n, which is also at or below the threshold and so also
        ' warns.
        If n <= GgScadenza Then
            m_PlusCe.MsgBoxErr("Lotto in scadenza - Mancano " & n.ToString & " giorni" _
                               , "Expiring lot - " & n.ToString & " day left", MsgBoxStyle.OkOnly)
        End If

    End Sub

    ''' <summary>
    ''' Checks whether the row quantity exceeds the stock (QtEsi). It returns True to refuse the row
    ''' and False to accept it. The ChkQtEsi setting chooses between a question defaulting to Yes, a
    ''' question defaulting to No, or a hard stop.
    ''' </summary>
    Private Function ControlloEsistenza() As Boolean
        ' A setting of "0" turns the stock check off entirely.
        If m_RstApp.ChkQtEsi = "0" Then Return False

        ' Rows without an article id (CaId of zero or less) are never checked.
        If GM.Value("CaId", True, -1, "") <= 0 Then Return False

        ' Only a shortfall goes on. For example, QtEsi 5 and Qt 8 give -3, while QtEsi 8 and Qt 8
        ' give 0 and pass.
        If GM.Value("QtEsi", True, -1, "") - GM.Value("Qt", True, -1, "") >= 0 Then Return False

        Select Case m_RstApp.ChkQtEsi
            ' With "S" the question defaults to Yes, so confirming accepts the row despite the
            ' shortfall.
            Case "S"
                If m_PlusCe.MsgBoxErr("Giacenza articolo insufficiente - Proseguo ?" _
                                   , "Insufficient stock item - Do I go on ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return True
            ' With "N" the same question defaults to No, so confirming refuses the row unless the
            ' user picks Yes.
            Case "N"
                If m_PlusCe.MsgBoxErr("Giacenza articolo insufficiente - Proseguo ?" _
                                   , "Insufficient stock item - Do I go on ?", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then Return True
            ' Any other setting value shows a message only and always refuses the row.
            Case Else
                m_PlusCe.MsgBoxErr("Giacenza articolo insufficiente" _
                                   , "Insufficient stock item", MsgBoxStyle.OkOnly)
                Return True
        End Select

        ' Reached when the user chose Yes under "S" or "N", so the row is accepted despite the
        ' shortfall.
        Return False
    End Function
End Class
