' Looks up the document's account and related records through stored procedures on
' m_PlusCe.Connection, and copies the results into GM.Value fields. GetConto is the main path. It
' reads TpConto, JConto, DDoc, TpDoc and JCauMaga from GM and runs the lookup. It can then walk
' the user through privacy, message, notes and fido prompts, and fill the account-dependent
' fields. GetContoDest, GetRecapito and GetPagamento each run a smaller lookup keyed on GM fields
' (JContoDest, JRecapito, JPagamento) that GetConto's assignment step writes, and each writes its
' answer back into GM. Each function returns True when it stops early, including when the lookup
' finds no match; otherwise it ends without a Return, which yields the Boolean default False.
Imports System.Data.SqlClient


Partial Public Class fpInpDoc
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The two flags are independent: NoMessaggi skips every prompt and NoAssegna skips every write
    ''' to GM, so with both True only the lookup runs. Prompts come before assignments, so answering
    ''' No returns True with no GM field changed.
    ''' </summary>
    Private Function GetConto(ByVal NoAssegna As Boolean, ByVal NoMessaggi As Boolean) As Boolean

        ' The command is disposed at End Using, so every output parameter must be read inside this
        ' block.
        Using cmAppoggio As New SqlCommand("sp_WinCeDoc_GetConto", m_PlusCe.Connection)

            With cmAppoggio
                ' With StoredProcedure the parameters are bound by name, so each name added below
                ' must match the procedure's declaration.
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@AppId", SqlDbType.Int)
                .Parameters("@AppId").Direction = ParameterDirection.Input
                .Parameters("@AppId").Value = m_AppId

                .Parameters.Add("@TpConto", SqlDbType.NChar, 1)
                .Parameters("@TpConto").Direction = ParameterDirection.Input
                ' TpConto is read again after the lookup and compared with "C" to decide whether
                ' the fido checks run at all.
                .Parameters("@TpConto").Value = GM.Value("TpConto", True, -1, "")

                .Parameters.Add("@JConto", SqlDbType.Int)
                .Parameters("@JConto").Direction = ParameterDirection.Input
                ' JConto goes through m_PlusCe.Int32Parse, while DDoc is assigned as GM returns it
                ' and converted to Int by SqlClient when the command executes.
                .Parameters("@JConto").Value = m_PlusCe.Int32Parse(GM.Value("JConto", True, -1, ""))

                .Parameters.Add("@DDoc", SqlDbType.Int)
                .Parameters("@DDoc").Direction = ParameterDirection.Input
                .Parameters("@DDoc").Value = GM.Value("DDoc", True, -1, "")

                .Parameters.Add("@TpDoc", SqlDbType.NChar, 3)
                .Parameters("@TpDoc").Direction = ParameterDirection.Input
                .Parameters("@TpDoc").Value = GM.Value("TpDoc", True, -1, "")

                .Parameters.Add("@JCauMaga", SqlDbType.NVarChar, 4)
                .Parameters("@JCauMaga").Direction = ParameterDirection.Input
                .Parameters("@JCauMaga").Value = GM.Value("JCauMaga", True, -1, "")

                ' From here on every parameter is output only; the NVarChar and NChar outputs
                ' carry explicit sizes because SqlClient needs a size to receive variable-length
                ' strings.
                .Parameters.Add("@Exists", SqlDbType.Bit)
                .Parameters("@Exists").Direction = ParameterDirection.Output

                .Parameters.Add("@JContoDest", SqlDbType.Int)
                .Parameters("@JContoDest").Direction = ParameterDirection.Output

                .Parameters.Add("@JRecapito", SqlDbType.Int)
                .Parameters("@JRecapito").Direction = ParameterDirection.Output

                .Parameters.Add("@JValuta", SqlDbType.NVarChar, 3)
                .Parameters("@JValuta").Direction = ParameterDirection.Output

                .Parameters.Add("@JListino", SqlDbType.NVarChar, 4)
                .Parameters("@JListino").Direction = ParameterDirection.Output

                .Parameters.Add("@JAgente", SqlDbType.Int)
                .Parameters("@JAgente").Direction = ParameterDirection.Output

                .Parameters.Add("@JIva", SqlDbType.NVarChar, 4)
                .Parameters("@JIva").Direction = ParameterDirection.Output

                .Parameters.Add("@JPagamento", SqlDbType.NVarChar, 6)
                .Parameters("@JPagamento").Direction = ParameterDirection.Output

                .Parameters.Add("@JBanca", SqlDbType.Int)
                .Parameters("@JBanca").Direction = ParameterDirection.Output

                .Parameters.Add("@JVettore", SqlDbType.Int)
                .Parameters("@JVettore").Direction = ParameterDirection.Output

                .Parameters.Add("@JSpedizione", SqlDbType.NVarChar, 3)
                .Parameters("@JSpedizione").Direction = ParameterDirection.Output

                .Parameters.Add("@JPorto", SqlDbType.NVarChar, 3)
                .Parameters("@JPorto").Direction = ParameterDirection.Output

                .Parameters.Add("@JImballo", SqlDbType.NVarChar, 3)
                .Parameters("@JImballo").Direction = ParameterDirection.Output

                .Parameters.Add("@Privacy", SqlDbType.Bit)
                .Parameters("@Privacy").Direction = ParameterDirection.Output

                .Parameters.Add("@NoChkFido", SqlDbType.Bit)
                .Parameters("@NoChkFido").Direction = ParameterDirection.Output

                .Parameters.Add("@Note", SqlDbType.NVarChar, 100)
                .Parameters("@Note").Direction = ParameterDirection.Output

                .Parameters.Add("@TestoMsg", SqlDbType.NVarChar, 100)
                .Parameters("@TestoMsg").Direction = ParameterDirection.Output

                .Parameters.Add("@BloccoMsg", SqlDbType.NChar, 1)
                .Parameters("@BloccoMsg").Direction = ParameterDirection.Output

                .Parameters.Add("@RecapitiExists", SqlDbType.Bit)
                .Parameters("@RecapitiExists").Direction = ParameterDirection.Output

                .Parameters.Add("@FidoExists", SqlDbType.Bit)
                .Parameters("@FidoExists").Direction = ParameterDirection.Output

                .Parameters.Add("@DScadenzaFido", SqlDbType.Int)
                .Parameters("@DScadenzaFido").Direction = ParameterDirection.Output

                .Parameters.Add("@DAvvisoFido", SqlDbType.Int)
                .Parameters("@DAvvisoFido").Direction = ParameterDirection.Output

                ' Precision 18 and scale 5 fix the shape of the three amounts used by the fido
                ' balance check.
                .Parameters.Add("@ARatificaFido", SqlDbType.Decimal)
                .Parameters("@ARatificaFido").Direction = ParameterDirection.Output
                .Parameters("@ARatificaFido").Precision = 18
                .Parameters("@ARatificaFido").Scale = 5

                .Parameters.Add("@AAllarmeFido", SqlDbType.Decimal)
                .Parameters("@AAllarmeFido").Direction = ParameterDirection.Output
                .Parameters("@AAllarmeFido").Precision = 18
                .Parameters("@AAllarmeFido").Scale = 5

                .Parameters.Add("@AEsposizione", SqlDbType.Decimal)
                .Parameters("@AEsposizione").Direction = ParameterDirection.Output
                .Parameters("@AEsposizione").Precision = 18
                .Parameters("@AEsposizione").Scale = 5

                ' Output parameter values are filled in only after this call returns.
                m_PlusCe.ExecuteNonQuery(cmAppoggio)
            End With

            ' No matching account: return True before any prompt or assignment.
            If Not cmAppoggio.Parameters("@Exists").Value Then Return True

            With cmAppoggio
                If Not NoMessaggi Then
                    ' The privacy prompt needs m_RstCma.AvvisaPrivacy on and @Privacy reported
                    ' False; answering No aborts with True.
                    If m_RstCma.AvvisaPrivacy And .Parameters("@Privacy").Value = False Then
                        If m_PlusCe.MsgBoxErr("Attenzione - Lettera privacy non inviata - Procedo ugualmente ?", "Privacy letter has not been sent - Do I go on ?", _
                                MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            Return True
                        End If
                    End If
                    ' A non-blank TestoMsg is handled first and BloccoMsg chooses how. "N" asks
                    ' Yes/No without an icon and "S" asks Yes/No with the exclamation icon. Any
                    ' other value, blank included, shows the text with OK only and always returns
                    ' True. Example: TestoMsg "X" with BloccoMsg "" gives an OK box, then the
                    ' function aborts.
                    If .Parameters("@TestoMsg").Value.ToString.Trim <> "" Then
                        Select Case (.Parameters("@BloccoMsg").Value.ToString.Trim)
                            Case "N"
                                ' The message text fills both text arguments, each followed by a
                                ' blank line and the question.
                                If m_PlusCe.MsgBoxErr(.Parameters("@TestoMsg").Value + vbCrLf + vbCrLf + "Procedo ?", _
                                        .Parameters("@TestoMsg").Value + vbCrLf + vbCrLf + "Do I go on ?", _
                                        MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                    Return True
                                End If
                            Case "S"
                                If m_PlusCe.MsgBoxErr(.Parameters("@TestoMsg").Value + vbCrLf + vbCrLf + "Procedo ?", _
                                        .Parameters("@TestoMsg").Value + vbCrLf + vbCrLf + "Do I go on ?", _
                                        MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                    Return True
                                End If
                            Case Else
                                m_PlusCe.MsgBoxErr(.Parameters("@TestoMsg").Value, .Parameters("@TestoMsg").Value, MsgBoxStyle.OkOnly)
                                Return True
                        End Select
                    End If
                    ' Notes are informational: shown with OK only when m_RstCma.VisNoteCliFor is
                    ' on, and they never abort.
                    If m_RstCma.VisNoteCliFor And (.Parameters("@Note").Value).ToString.Trim <> "" Then
                        m_PlusCe.MsgBoxErr(.Parameters("@Note").Value, .Parameters("@Note").Value, MsgBoxStyle.OkOnly)
                    End If
                    ' Fido checks run only for TpConto "C"; any other account type goes straight
                    ' to the assignment step.
                    If GM.Value("TpConto", True, -1, "") = "C" Then
                        ' With no fido only the existence warning can appear; the ratification,
                        ' expiry and balance checks all sit in the Else branch.
                        If Not .Parameters("@FidoExists").Value Then
                            If m_RstCma.ChkEsiFido Then
                                If m_PlusCe.MsgBoxErr("Fido cliente inesistente - Procedo ugualmente ?", "Trust customer not found - Do I go on ?", _
                                        MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                    Return True
                                End If
                            End If
                        Else
                            If m_RstCma.ChkEsiFido Then
                                ' An ARatificaFido of zero counts as not ratified, and the same
                                ' zero also turns off the balance check further down.
                                If .Parameters("@ARatificaFido").Value = 0 Then
                                    If m_PlusCe.MsgBoxErr("Fido cliente non ratificato - Procedo ugualmente ?", "Trust customer not ratified - Do I go on ?", _
                                        MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                        Return True
                                    End If
                                End If
                            End If
                            If m_RstCma.AvvisoScadFido Then
                                ' Dates are compared as integers: DDoc after DScadenzaFido means
                                ' expired, otherwise DDoc on or after DAvvisoFido means expiring.
                                ' Example: DScadenzaFido 500, DAvvisoFido 480, DDoc 490 gives only
                                ' the expiring prompt. DDoc 501 gives only the expired prompt,
                                ' because the ElseIf is skipped.
                                If (GM.Value("DDoc", True, -1, "") > .Parameters("@DScadenzaFido").Value) Then
                                    If m_PlusCe.MsgBoxErr("Fido cliente scaduto - Procedo ugualmente ?", "Trust customer expired - Do I go on ?", _
                                            MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                        Return True
                                    End If
                                ElseIf GM.Value("DDoc", True, -1, "") >= .Parameters("@DAvvisoFido").Value Then
                                    If m_PlusCe.MsgBoxErr("Fido cliente in scadenza - Procedo ugualmente ?", "Trust expiring customer - Do I go on ?", _
                                            MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                        Return True
                                    End If
                                End If
                            End If
                            ' The balance check needs m_RstCma.ChkFidoCli on and @NoChkFido False
                            ' for this account. It warns when ARatificaFido minus AAllarmeFido
                            ' minus AEsposizione is negative. Example: 1000 − 100 − 950 = −50
                            ' prompts; 1000 − 100 − 800 = 100 stays silent.
                            If m_RstCma.ChkFidoCli And .Parameters("@NoChkFido").Value = False Then
                                If (.Parameters("@ARatificaFido").Value <> 0 And .Parameters("@ARatificaFido").Value - .Parameters("@AAllarmeFido").Value - .Parameters("@AEsposizione").Value < 0) Then
                                    If m_PlusCe.MsgBoxErr("Messaggio fuori fido - Procedo ugualmente ?", "Message out of trust - Do I go on ?", _
                                            MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Reached only when every prompt was passed or skipped, so a declined prompt never
                ' leaves GM half-assigned.
                If Not NoAssegna Then

                    ' These five fields are overwritten with the procedure outputs as returned,
                    ' even when blank or zero, and m_RstApp is not consulted for them.
                    GM.Value("JValuta", True, -1, "") = .Parameters("@JValuta").Value
                    GM.Value("JListino", True, -1, "") = .Parameters("@JListino").Value
                    GM.Value("JPagamento", True, -1, "") = .Parameters("@JPagamento").Value
                    GM.Value("JBanca", True, -1, "") = .Parameters("@JBanca").Value
                    GM.Value("JVettore", True, -1, "") = .Parameters("@JVettore").Value

                    ' The destination account changes only when TpConto equals TpContoDest. A
                    ' non-zero output is stored as text. On zero, an empty JContoDest is filled
                    ' with JConto and a non-empty one is kept. Example: output 0, JContoDest ""
                    ' and JConto "42" give JContoDest "42".
                    If GM.Value("TpConto", True, -1, "") = GM.Value("TpContoDest", True, -1, "") Then
                        If .Parameters("@JContoDest").Value <> 0 Then
                            GM.Value("JContoDest", True, -1, "") = (.Parameters("@JContoDest").Value).ToString
                        Else
                            If GM.Value("JContoDest", True, -1, "") = "" Then
                                GM.Value("JContoDest", True, -1, "") = GM.Value("JConto", True, -1, "")
                            End If
                        End If
                    End If

                    'Assegna dati appoggio se non vuoti
                    If m_RstApp.JIva <> "" Then
                        ' For these six fields an m_RstApp value takes precedence over the
                        ' procedure output; strings count as empty when "", numbers when 0.
                        GM.Value("JIva", True, -1, "") = m_RstApp.JIva
                    Else
                        GM.Value("JIva", True, -1, "") = .Parameters("@JIva").Value
                    End If
                    If m_RstApp.JRecapito <> 0 Then
                        ' The JRecapito written here is the key GetRecapito later reads from GM.
                        GM.Value("JRecapito", True, -1, "") = m_RstApp.JRecapito
                    Else
                        GM.Value("JRecapito", True, -1, "") = .Parameters("@JRecapito").Value
                    End If
                    If m_RstApp.JAgente <> 0 Then
                        ' JAgente can be replaced again by GetContoDest when
                        ' m_RstSeq.AgenteContoDest is on, so whichever of the two runs later
                        ' decides its value.
                        GM.Value("JAgente", True, -1, "") = m_RstApp.JAgente
                    Else
                        GM.Value("JAgente", True, -1, "") = .Parameters("@JAgente").Value
                    End If
                    If m_RstApp.JSpedizione <> "" Then
                        GM.Value("JSpedizione", True, -1, "") = m_RstApp.JSpedizione
                    Else
                        GM.Value("JSpedizione", True, -1, "") = .Parameters("@JSpedizione").Value
                    End If
                    If m_RstApp.JPorto <> "" Then
                        GM.Value("JPorto", True, -1, "") = m_RstApp.JPorto
                    Else
                        GM.Value("JPorto", True, -1, "") = .Parameters("@JPorto").Value
                    End If
                    If m_RstApp.JImballo <> "" Then
                        GM.Value("JImballo", True, -1, "") = m_RstApp.JImballo
                    Else
                        GM.Value("JImballo", True, -1, "") = .Parameters("@JImballo").Value
                    End If
                End If
            End With

        End Using

    End Function

    ''' <summary>
    ''' Looks up the destination account from TpContoDest, JContoDest and DDoc, and writes at most
    ''' JAgente. It returns True when no match is found, else False.
    ''' </summary>
    Private Function GetContoDest() As Boolean

        Using cmAppoggio As New SqlCommand("sp_WinCeDoc_GetContoDest", m_PlusCe.Connection)

            With cmAppoggio
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@TpConto", SqlDbType.NChar, 1)
                .Parameters("@TpConto").Direction = ParameterDirection.Input
                ' The procedure's @TpConto input takes the destination type, not the document's
                ' TpConto.
                .Parameters("@TpConto").Value = GM.Value("TpContoDest", True, -1, "")

                .Parameters.Add("@JConto", SqlDbType.Int)
                .Parameters("@JConto").Direction = ParameterDirection.Input
                ' JContoDest may have been filled by GetConto, either from its output or copied
                ' from JConto.
                .Parameters("@JConto").Value = m_PlusCe.Int32Parse(GM.Value("JContoDest", True, -1, ""))

                .Parameters.Add("@DDoc", SqlDbType.Int)
                .Parameters("@DDoc").Direction = ParameterDirection.Input
                .Parameters("@DDoc").Value = GM.Value("DDoc", True, -1, "")

                .Parameters.Add("@Exists", SqlDbType.Bit)
                .Parameters("@Exists").Direction = ParameterDirection.Output

                .Parameters.Add("@JAgente", SqlDbType.Int)
                .Parameters("@JAgente").Direction = ParameterDirection.Output

                m_PlusCe.ExecuteNonQuery(cmAppoggio)
            End With

            ' No match: return True with JAgente untouched.
            If Not cmAppoggio.Parameters("@Exists").Value Then Return True

            With cmAppoggio

                ' Only with m_RstSeq.AgenteContoDest on. A non-zero m_RstApp.JAgente still beats
                ' the destination's agent, the same precedence GetConto applies.
                If m_RstSeq.AgenteContoDest Then
                    'Assegna dati appoggio se non vuoti
                    If m_RstApp.JAgente <> 0 Then
                        GM.Value("JAgente", True, -1, "") = m_RstApp.JAgente
                    Else
                        GM.Value("JAgente", True, -1, "") = .Parameters("@JAgente").Value
                    End If
                End If
            End With

        End Using

    End Function

    ''' <summary>
    ''' Fetches the parts of one address for the account and the JRecapito currently in GM, and
    ''' copies them into the five ...Rec fields. When nothing matches it returns True and leaves
    ''' earlier ...Rec values as they were; otherwise it returns False.
    ''' </summary>
    Private Function GetRecapito() As Boolean

        Using cmAppoggio As New SqlCommand("sp_WinCeDoc_GetRecapito", m_PlusCe.Connection)

            With cmAppoggio
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@TpConto", SqlDbType.NChar, 1)
                .Parameters("@TpConto").Direction = ParameterDirection.Input
                .Parameters("@TpConto").Value = GM.Value("TpConto", True, -1, "")

                .Parameters.Add("@JConto", SqlDbType.Int)
                .Parameters("@JConto").Direction = ParameterDirection.Input
                .Parameters("@JConto").Value = m_PlusCe.Int32Parse(GM.Value("JConto", True, -1, ""))

                .Parameters.Add("@JRecapito", SqlDbType.Int)
                .Parameters("@JRecapito").Direction = ParameterDirection.Input
                ' JRecapito is passed as GM returns it and converted to Int by SqlClient at
                ' execution, unlike JConto above.
                .Parameters("@JRecapito").Value = GM.Value("JRecapito", True, -1, "")

                .Parameters.Add("@Exists", SqlDbType.Bit)
                .Parameters("@Exists").Direction = ParameterDirection.Output

                ' Sizes bound the returned strings: 50 for RagSoc, Indirizzo and Citta, 10 for
                ' Cap, 2 for Provincia.
                .Parameters.Add("@RagSoc", SqlDbType.NVarChar, 50)
                .Parameters("@RagSoc").Direction = ParameterDirection.Output

                .Parameters.Add("@Indirizzo", SqlDbType.NVarChar, 50)
                .Parameters("@Indirizzo").Direction = ParameterDirection.Output

                .Parameters.Add("@Cap", SqlDbType.NVarChar, 10)
                .Parameters("@Cap").Direction = ParameterDirection.Output

                .Parameters.Add("@Citta", SqlDbType.NVarChar, 50)
                .Parameters("@Citta").Direction = ParameterDirection.Output

                .Parameters.Add("@Provincia", SqlDbType.NVarChar, 2)
                .Parameters("@Provincia").Direction = ParameterDirection.Output

                m_PlusCe.ExecuteNonQuery(cmAppoggio)
            End With

            ' No match: return True before any ...Rec field is written.
            If Not cmAppoggio.Parameters("@Exists").Value Then Return True

            ' All five fields are copied as returned, so a blank output overwrites an earlier
            ' value with blank.
            With GM
                .Value("RagSocRec", True, -1, "") = cmAppoggio.Parameters("@RagSoc").Value
                .Value("IndirizzoRec", True, -1, "") = cmAppoggio.Parameters("@Indirizzo").Value
                .Value("CapRec", True, -1, "") = cmAppoggio.Parameters("@Cap").Value
                .Value("CittaRec", True, -1, "") = cmAppoggio.Parameters("@Citta").Value
                .Value("ProvinciaRec", True, -1, "") = cmAppoggio.Parameters("@Provincia").Value
            End With

        End Using

    End Function

    ''' <summary>
    ''' Checks JPagamento for the current account and, on a match, writes only JBanca. It returns
    ''' True when no match is found, else False.
    ''' </summary>
    Private Function GetPagamento() As Boolean

        Using cmAppoggio As New SqlCommand("sp_WinCeDoc_GetPagamento", m_PlusCe.Connection)

            With cmAppoggio
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@JPagamento", SqlDbType.NVarChar, 6)
                .Parameters("@JPagamento").Direction = ParameterDirection.Input
                ' JPagamento is the value GetConto's assignment step copies from its own output.
                .Parameters("@JPagamento").Value = GM.Value("JPagamento", True, -1, "")

                .Parameters.Add("@TpConto", SqlDbType.NChar, 1)
                .Parameters("@TpConto").Direction = ParameterDirection.Input
                .Parameters("@TpConto").Value = GM.Value("TpConto", True, -1, "")

                .Parameters.Add("@JConto", SqlDbType.Int)
                .Parameters("@JConto").Direction = ParameterDirection.Input
                .Parameters("@JConto").Value = m_PlusCe.Int32Parse(GM.Value("JConto", True, -1, ""))

                .Parameters.Add("@Exists", SqlDbType.Bit)
                .Parameters("@Exists").Direction = ParameterDirection.Output

                .Parameters.Add("@JBanca", SqlDbType.Int)
                .Parameters("@JBanca").Direction = ParameterDirection.Output

                m_PlusCe.ExecuteNonQuery(cmAppoggio)
            End With

            ' No match: return True and keep whatever JBanca GM already holds.
            If Not cmAppoggio.Parameters("@Exists").Value Then Return True

            ' Replaces the JBanca that GetConto assigned, but only on a match.
            GM.Value("JBanca", True, -1, "") = cmAppoggio.Parameters("@JBanca").Value

        End Using

    End Function

End Class
