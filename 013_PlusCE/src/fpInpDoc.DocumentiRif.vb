' Loads a referenced document through SetCommandGetDoc and copies its data into the form's GM
' field store, then passes the document's next row id to RicercaRigaProposta. GetDocRif handles
' the header reference: it rejects missing or closed documents, shows the document's note and,
' unless disabled, proposes account, deposits, VAT, job, delivery address and terms. GetDocRifRiga
' checks a row-level reference against the account and payment already on the form. GetCommessa
' resolves a job through a stored procedure. Each function returns True to tell the caller to stop
' and False to go on.
Imports System.Data.SqlClient

Partial Public Class fpInpDoc
    Inherits System.Windows.Forms.Form

    '''' SEZIONE DICHIARAZIONI
    ' Variabili private
    '


#Region "DocumentiRif"

    ''' <summary>
    ''' Reads the reference key from the GM fields AnnoRif, TpDocRif, JSeqDocRif and YDocRif. Every
    ''' failed check shows a bilingual message and returns True before any reference key is written.
    ''' </summary>
    Private Function GetDocRif() As Boolean

        ' Stays 0 unless the command block runs to the end. Any early return skips
        ' RicercaRigaProposta entirely.
        Dim RigaIdNext As Integer = 0

#Region "Sub GetDocRif"
        Using cmd As New SqlCommand

            ' The output parameters are read right after this call, so SetCommandGetDoc must both
            ' build and execute the command.
            SetCommandGetDoc(cmd, "R", CShort(GM.Value("AnnoRif")), CStr(GM.Value("TpDocRif")), CStr(GM.Value("JSeqDocRif")), CInt(GM.Value("YDocRif")))

            If Not cmd.Parameters("@Exists").Value Then
                m_PlusCe.MsgBoxErr("Documento " & m_PlusCe.GetDesBas("DREWCE", m_RstApp.TpDocRif) & " non presente", _
                                   m_PlusCe.GetDesBas("DREWCE", m_RstApp.TpDocRif) & " not found", MsgBoxStyle.OkOnly)
                Return True
            End If

            With cmd

                ' Order types are those accepted by CheckTpDocOrd. A fulfilled order aborts, while
                ' other document types pass whatever @Evaso holds.
                If CheckTpDocOrd(CStr(GM.Value("TpDocRif"))) And .Parameters("@Evaso").Value = True Then
                    m_PlusCe.MsgBoxErr("Ordine già evaso", "Order already shipped", MsgBoxStyle.OkOnly)
                    Return True
                End If

                ' For a picking, a completed one aborts. An existing picking for the same delivery
                ' address only warns and processing continues.
                If CheckTpDocSpe(CStr(GM.Value("TpDocRif"))) Then
                    If CBool(.Parameters("@Evaso").Value) Then
                        m_PlusCe.MsgBoxErr("Spedizione completata", "Picking completed", MsgBoxStyle.OkOnly)
                        Return True
                    End If
                    If CBool(.Parameters("@SpeRecapito").Value) Then
                        m_PlusCe.MsgBoxErr("E' già presente un prelievo per la destinazione " & .Parameters("@RagSocRec").Value, _
                                           "There is already a picking for the end customer " & .Parameters("@RagSocRec").Value, MsgBoxStyle.OkOnly)
                    End If
                End If

                ' A non-blank note is shown to the user. When NoteDaDocRif is set, it is copied
                ' into the Note field even if it is blank.
                If .Parameters("@Note").Value.ToString.Trim <> "" Then
                    MsgBox(.Parameters("@Note").Value, , Me.m_PlusCe.TitleApp)
                End If
                If Me.m_RstCma.NoteDaDocRif Then
                    Me.GM.Value("Note", True, -1, "") = .Parameters("@Note").Value
                End If

                ' With NoPropDocRif set, nothing is proposed, but the reference keys further down
                ' are still written.
                If Not Me.m_RstCma.NoPropDocRif Then

                    ' proposte il cliente solo se stessa tipo destinatario altrimenti il prelievo potrebbe essere solo magazzino.
                    If Me.GM.Value("TpConto") = cmd.Parameters("@TpConto").Value Then
                        Me.GM.Value("JConto", 0, -1, "") = cmd.Parameters("@JConto").Value.ToString
                        ' Runs right after JConto is set, so the lookup sees the proposed account.
                        ' The fields assigned below come after it, so their document values are
                        ' the final ones. A True result aborts before they are copied.
                        If GetConto(True, False) Then Return True
                        If Me.m_RstCma.JDepDaDocRif Then
                            Me.GM.Value("JDepPri", True, -1, "") = cmd.Parameters("@JDepPri").Value
                            Me.GM.Value("JDepSec", True, -1, "") = cmd.Parameters("@JDepSec").Value
                        End If
                        ' The destination account is copied only when its type matches the form's,
                        ' the same rule used for the main account.
                        If Me.GM.Value("TpContoDest") = cmd.Parameters("@TpContoDest").Value Then
                            Me.GM.Value("JContoDest", 0, -1, "") = cmd.Parameters("@JContoDest").Value.ToString
                        End If
                        ' A non-empty application-level VAT code overrides the referenced
                        ' document's own code.
                        If Me.m_RstApp.JIva <> "" Then
                            Me.GM.Value("JIva", 0, -1, "") = Me.m_RstApp.JIva
                        Else
                            Me.GM.Value("JIva", 0, -1, "") = cmd.Parameters("@JIva").Value
                        End If
                        Me.GM.Value("CommessaId", 0, -1, "") = cmd.Parameters("@CommessaId").Value
                        Me.GM.Value("AnnoCommessa", 0, -1, "") = cmd.Parameters("@AnnoCommessa").Value
                        Me.GM.Value("JSeqCommessa", 0, -1, "") = cmd.Parameters("@JSeqCommessa").Value
                        Me.GM.Value("YCommessa", 0, -1, "") = cmd.Parameters("@YCommessa").Value
                        Me.GM.Value("JRecapito", 0, -1, "") = cmd.Parameters("@JRecapito").Value
                        Me.GM.Value("RagSocRec", 0, -1, "") = cmd.Parameters("@RagSocRec").Value
                        Me.GM.Value("IndirizzoRec", 0, -1, "") = cmd.Parameters("@IndirizzoRec").Value
                        Me.GM.Value("CapRec", 0, -1, "") = cmd.Parameters("@CapRec").Value
                        Me.GM.Value("CittaRec", 0, -1, "") = cmd.Parameters("@CittaRec").Value
                        Me.GM.Value("ProvinciaRec", 0, -1, "") = cmd.Parameters("@ProvinciaRec").Value
                        Me.GM.Value("JValuta", 0, -1, "") = cmd.Parameters("@JValuta").Value
                        Me.GM.Value("JListino", 0, -1, "") = cmd.Parameters("@JListino").Value
                        Me.GM.Value("JAgente", 0, -1, "") = cmd.Parameters("@JAgente").Value
                        Me.GM.Value("JPagamento", 0, -1, "") = cmd.Parameters("@JPagamento").Value
                        Me.GM.Value("JBanca", 0, -1, "") = cmd.Parameters("@JBanca").Value
                        Me.GM.Value("JVettore", 0, -1, "") = cmd.Parameters("@JVettore").Value
                        Me.GM.Value("JSpedizione", 0, -1, "") = cmd.Parameters("@JSpedizione").Value
                        Me.GM.Value("JPorto", 0, -1, "") = cmd.Parameters("@JPorto").Value
                        Me.GM.Value("JImballo", 0, -1, "") = cmd.Parameters("@JImballo").Value
                    End If

                    ' The document's movement cause is taken only when the procedure sets
                    ' @SetCauMaga, and it is then validated by GetCauMaga. A True result from
                    ' GetCauMaga aborts.
                    If CBool(.Parameters("@SetCauMaga").Value) Then
                        Me.GM.Value("JCauMaga", True, -1, "") = cmd.Parameters("@JCauMaga").Value
                        If GetCauMaga() Then Return True
                    End If

                    GM.SearchTableControls("Tes")
                    GM.SearchTableControls("Rig")
                    GM.SearchTableControls("Tra")

                End If

                ' Header and row reference fields receive the same values, so rows entered next
                ' point at the same document by default. The header key fields are replaced with
                ' the values the procedure returned.
                Me.GM.Value("DocRifId", 0, -1, "") = .Parameters("@DocId").Value
                Me.GM.Value("AnnoRif", 0, -1, "") = .Parameters("@Anno").Value
                Me.GM.Value("JSeqDocRif", 0, -1, "") = .Parameters("@JSeqDoc").Value
                Me.GM.Value("YDocRif", 0, -1, "") = .Parameters("@YDoc").Value
                Me.GM.Value("DocRifIdRiga", 0, -1, "") = .Parameters("@DocId").Value
                Me.GM.Value("AnnoRifRiga", 0, -1, "") = .Parameters("@Anno").Value
                Me.GM.Value("JSeqDocRifRiga", 0, -1, "") = .Parameters("@JSeqDoc").Value
                Me.GM.Value("YDocRifRiga", 0, -1, "") = .Parameters("@YDoc").Value

                RigaIdNext = .Parameters("@RigaIdNext").Value

            End With
        End Using
#End Region

        ' Runs after the command is disposed and only when no check aborted.
        RicercaRigaProposta(RigaIdNext)

        Return False

    End Function

#Region "Sub GetDocRifRiga"
    ''' <summary>
    ''' Validates a reference given explicitly for a row. It changes only the row-level reference
    ''' fields and leaves the header reference as it is.
    ''' </summary>
    Private Function GetDocRifRiga(ByVal Anno As Short, ByVal TpDoc As String, ByVal JSeqDoc As String, ByVal YDoc As Integer) As Boolean

        Dim RigaIdNext As Integer = 0

        ' A document number of 0 clears the row reference and counts as success, without querying
        ' the database.
        If YDoc = 0 Then
            Me.GM.Value("DocRifIdRiga", True, -1, "") = 0
            Me.GM.Value("YDocRifRiga", True, -1, "") = 0
            Return False
        End If

        Using cmd As New SqlCommand

            SetCommandGetDoc(cmd, "R", Anno, TpDoc, JSeqDoc, YDoc)

            ' Unlike GetDocRif, a missing document aborts silently, with no message.
            If Not cmd.Parameters("@Exists").Value Then
                Return True
            End If
            With cmd
                If CheckTpDocOrd(TpDoc) And .Parameters("@Evaso").Value = True Then
                    m_PlusCe.MsgBoxErr("Ordine già evaso", "Order already shipped", MsgBoxStyle.OkOnly)
                    Return True
                End If

                ' A completed picking aborts here as well. The delivery-address warning from
                ' GetDocRif is not repeated.
                If CheckTpDocSpe(TpDoc) And .Parameters("@Evaso").Value = True Then
                    m_PlusCe.MsgBoxErr("Spedizione chiusa", "The picking is closed", MsgBoxStyle.OkOnly)
                    Return True
                End If

                ' The document's account is compared as a string with the form's JConto. A numeric
                ' 123 matches "123", and any difference aborts.
                If Me.GM.Value("JConto") <> .Parameters("@JConto").Value.ToString Then
                    m_PlusCe.MsgBoxErr("Cliente/fornitore incongruente", "Customer/Supplier inconsistent", MsgBoxStyle.OkOnly)
                    Return True
                End If

                ' Payment codes are compared case-insensitively. On a mismatch the user chooses:
                ' Yes continues and No aborts.
                If StrComp(Me.GM.Value("JPagamento"), .Parameters("@JPagamento").Value, CompareMethod.Text) <> 0 Then
                    If m_PlusCe.MsgBoxErr("Pagamento incongruente - Procedo ugualmente ?", "Payment inconsistent - Do I go on ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return True
                End If

                Me.GM.Value("DocRifIdRiga", True, -1, "") = .Parameters("@DocId").Value
                Me.GM.Value("AnnoRifRiga", True, -1, "") = .Parameters("@Anno").Value
                Me.GM.Value("JSeqDocRifRiga", True, -1, "") = .Parameters("@JSeqDoc").Value
                Me.GM.Value("YDocRifRiga", True, -1, "") = .Parameters("@YDoc").Value

                RigaIdNext = .Parameters("@RigaIdNext").Value

            End With

            ' Unlike GetDocRif, this call runs before the command is disposed.
            RicercaRigaProposta(RigaIdNext)

        End Using

        Return False

    End Function
#End Region

    ''' <summary>
    ''' Case-insensitive match against six order-type codes, so "ocl" also returns True. Or
    ''' evaluates every comparison, which has no effect on the result.
    ''' </summary>
    Private Function CheckTpDocOrd(ByVal TpDoc As String) As Boolean
        Dim b As Boolean = StrComp(TpDoc, "OCL", CompareMethod.Text) = 0 Or _
                           StrComp(TpDoc, "OFN", CompareMethod.Text) = 0 Or _
                           StrComp(TpDoc, "ODL", CompareMethod.Text) = 0 Or _
                           StrComp(TpDoc, "OPM", CompareMethod.Text) = 0 Or _
                           StrComp(TpDoc, "RDA", CompareMethod.Text) = 0 Or _
                           StrComp(TpDoc, "ODP", CompareMethod.Text) = 0
        Return b
    End Function

    ''' <summary>
    ''' True only for "SPE", compared case-insensitively.
    ''' </summary>
    Private Function CheckTpDocSpe(ByVal TpDoc As String) As Boolean
        Dim b As Boolean = StrComp(TpDoc, "SPE", CompareMethod.Text) = 0
        Return b
    End Function

#End Region

#Region "Commessa"
    ''' <summary>
    ''' Looks up a job from the AnnoCommessa, JSeqCommessa and YCommessa fields. It returns True
    ''' without a message when the job is not found, leaving GM unchanged.
    ''' </summary>
    Private Function GetCommessa() As Boolean
        Using cmd As New SqlCommand("sp_WinCeDoc_GetCommessa", Me.m_PlusCe.Connection)
            With cmd
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@AnnoCommessaIn", SqlDbType.SmallInt)
                .Parameters("@AnnoCommessaIn").Direction = ParameterDirection.Input
                .Parameters("@AnnoCommessaIn").Value = Me.GM.Value("AnnoCommessa")

                .Parameters.Add("@JSeqCommessaIn", SqlDbType.Char, 3)
                .Parameters("@JSeqCommessaIn").Direction = ParameterDirection.Input
                .Parameters("@JSeqCommessaIn").Value = Me.GM.Value("JSeqCommessa")

                .Parameters.Add("@YCommessaIn", SqlDbType.Int)
                .Parameters("@YCommessaIn").Direction = ParameterDirection.Input
                .Parameters("@YCommessaIn").Value = Me.GM.Value("YCommessa")

                ' Output parameters carry the found job's keys and its customer. They are read
                ' only after execution.
                .Parameters.Add("@Exists", SqlDbType.Bit)
                .Parameters("@Exists").Direction = ParameterDirection.Output
                .Parameters.Add("@CommessaId", SqlDbType.Int)
                .Parameters("@CommessaId").Direction = ParameterDirection.Output
                .Parameters.Add("@AnnoCommessa", SqlDbType.SmallInt)
                .Parameters("@AnnoCommessa").Direction = ParameterDirection.Output
                .Parameters.Add("@JSeqCommessa", SqlDbType.Char, 3)
                .Parameters("@JSeqCommessa").Direction = ParameterDirection.Output
                .Parameters.Add("@YCommessa", SqlDbType.Int)
                .Parameters("@YCommessa").Direction = ParameterDirection.Output
                .Parameters.Add("@JCliente", SqlDbType.Int)
                .Parameters("@JCliente").Direction = ParameterDirection.Output

                ' Runs through the m_PlusCe wrapper on its shared connection. The output values
                ' become available once it returns.
                Me.m_PlusCe.ExecuteNonQuery(cmd)

            End With
            If Not cmd.Parameters("@Exists").Value Then Return True
            With Me.GM
                .Value("CommessaId", True, -1, "") = cmd.Parameters("@CommessaId").Value
                .Value("AnnoCommessa", True, -1, "") = cmd.Parameters("@AnnoCommessa").Value
                .Value("JSeqCommessa", True, -1, "") = cmd.Parameters("@JSeqCommessa").Value
                .Value("YCommessa", True, -1, "") = cmd.Parameters("@YCommessa").Value
                ' The integer customer id is stored as text, matching the string comparison
                ' GetDocRifRiga makes on JConto.
                .Value("JConto", True, -1, "") = cmd.Parameters("@JCliente").Value.ToString
            End With
        End Using

        Return False

    End Function
#End Region

End Class
