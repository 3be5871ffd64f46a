''' <summary>
''' Shows the MsgForm text, centred at the top of the label, when the form loads; set MsgForm before
''' showing it.
''' </summary>
Public Class fpMsgFrm
    Public MsgForm As String
    Private Sub fpMsgFrm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        With lblMsgForm
            .TextAlign = System.Drawing.ContentAlignment.TopCenter

            .Text = MsgForm
            .Refresh()
        End With

    End Sub

End Class
