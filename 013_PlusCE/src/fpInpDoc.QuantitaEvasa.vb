' Checks the quantity entered on a document row against its referenced order row and decides
' whether the entry must be rejected. A stored procedure reports whether the quantity is over, and
' an application setting chooses how the operator is told. Small predicates read the application,
' sequence and warehouse-reason settings to decide whether quantity editing, the row grid and lot
' handling apply. Two GM event handlers redirect focus when Escape is pressed on the header
' buttons and pass decimal-place requests to GM_GetNumberDecimals.
Partial Public Class fpInpDoc
    Inherits System.Windows.Forms.Form

#Region " Private Function"

    ''' <summary>
    ''' Returns True only when the row must be rejected. Every early Exit Function returns the
    ''' default False, meaning no objection.
    ''' </summary>
    Private Function ControlloQuantitaEvasa() As Boolean

        ' A setting of "0" turns the check off, so the stored procedure is never called.
        If m_RstApp.TpMsgQtEvaso = "0" Then Exit Function


        ' A row with no referenced order row (RigaRifId 0) has nothing to compare against, so it
        ' passes.
        If GM.Value("RigaRifId") = 0 Then Exit Function

        Dim RetFunzione As Boolean = False

        Using cmd As New SqlClient.SqlCommand("sp_WinCeDoc_ChkQtEvaso", m_PlusCe.Connection)

            With cmd

                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@RigaId", SqlDbType.Float)
                .Parameters.Item("@RigaId").Direction = ParameterDirection.Input
                .Parameters.Item("@RigaId").Value = GM.Value("RigaId")

                .Parameters.Add("@RigaOrdId", SqlDbType.Float)
                .Parameters.Item("@RigaOrdId").Direction = ParameterDirection.Input
                .Parameters.Item("@RigaOrdId").Value = GM.Value("RigaRifId")

                .Parameters.Add("@JCauMaga", SqlDbType.VarChar, 4)
                .Parameters.Item("@JCauMaga").Direction = ParameterDirection.Input
                .Parameters.Item("@JCauMaga").Value = GM.Value("JCauMaga")

                ' Both @Pezzi and @Qt receive the same GM "Qt" value, as decimals with 18 digits
                ' and 5 after the point.
                .Parameters.Add("@Pezzi", SqlDbType.Decimal)
                .Parameters.Item("@Pezzi").Direction = ParameterDirection.Input
                .Parameters.Item("@Pezzi").Precision = 18
                .Parameters.Item("@Pezzi").Scale = 5
                .Parameters.Item("@Pezzi").Value = GM.Value("Qt")

                .Parameters.Add("@Qt", SqlDbType.Decimal)
                .Parameters.Item("@Qt").Direction = ParameterDirection.Input
                .Parameters.Item("@Qt").Precision = 18
                .Parameters.Item("@Qt").Scale = 5
                .Parameters.Item("@Qt").Value = GM.Value("Qt")

                .Parameters.Add("@Result", SqlDbType.Bit)
                .Parameters.Item("@Result").Direction = ParameterDirection.Output

            End With

            m_PlusCe.ExecuteNonQuery(cmd)

            ' The output bit @Result is read only after execution. False means the quantity is
            ' within the order and the row passes.
            RetFunzione = cmd.Parameters.Item("@Result").Value

        End Using

        If RetFunzione = False Then Exit Function

        ' "S" and "N" both let the operator continue. "S" preselects Yes, while "N" adds
        ' vbDefaultButton2 so No is preselected. Any other value shows an OK-only message and
        ' always rejects the row.
        Select Case m_RstApp.TpMsgQtEvaso
            Case "S"
                If m_PlusCe.MsgBoxErr("Quantità evasa superiore alla quantità ordinata - Proseguo ?", _
                                      "Quantity dispatched greater than the quantity ordered - Do I go on ?", vbYesNo) = MsgBoxResult.No Then
                    Return True

                End If

            Case "N"
                If m_PlusCe.MsgBoxErr("Quantità evasa superiore alla quantità ordinata - Proseguo ?", _
                                      "Quantity dispatched greater than the quantity ordered - Do I go on ?", vbYesNo + vbDefaultButton2) = MsgBoxResult.No Then
                    Return True

                End If

            Case Else
                m_PlusCe.MsgBoxErr("Quantità evasa superiore alla quantità ordinata", _
                                   "Quantity dispatched greater than the quantity ordered", vbOKOnly)
                Return True

        End Select

        Return False

    End Function

    Private Function IsQtEnabled() As Boolean

        ' Quantity is editable only in states "I" or "O".
        Return (m_RstApp.StQt = "I" Or m_RstApp.StQt = "O")

    End Function

    Private Function IsGrdRigheEnabled() As Boolean

        Return m_RstApp.StGrdRighe = "R"

    End Function

    Private Function IsLotti() As Boolean
        'controllo x vedere se applicazione - sequenza - causale prevedono la gestione dei lotti
        Return (m_PlusCe.Lotti And m_RstSeq.Lotti And m_RstCma.Lotti)
    End Function


#End Region

#Region " GoMask Event "

    ' ** GM_KeyEscape
    Private Sub GM_KeyEscape(ByVal Name As String, ByRef FocusNextControl As String, ByRef Cancel As Boolean) _
                             Handles GM.KeyEscape

        ' Escape on either header button moves focus to DDoc. Other controls keep the default
        ' behaviour.
        Select Case Name
            Case "CmdTesOk", _
                 "CmdTesCancel"

                FocusNextControl = "DDoc"

        End Select

    End Sub

    ' ** GoMaskCe_GetNumberDecimals
    Private Sub GoMaskCe_GetNumberDecimals(ByVal FormName As String, ByVal ControlName As String, ByVal FieldName As String, ByRef Decimals As Integer) _
        Handles GM.GetNumberDecimals

        ' Decimals is passed ByRef, so whatever the shared helper sets is returned to GM.
        GM_GetNumberDecimals(FormName, ControlName, FieldName, Decimals)

    End Sub

#End Region

End Class
