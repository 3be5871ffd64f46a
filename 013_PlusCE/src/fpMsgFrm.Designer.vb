<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fpMsgFrm
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificare nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.lblMsgForm = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblMsgForm
        '
        Me.lblMsgForm.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblMsgForm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMsgForm.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Bold)
        Me.lblMsgForm.ForeColor = System.Drawing.Color.White
        Me.lblMsgForm.Location = New System.Drawing.Point(0, 0)
        Me.lblMsgForm.Name = "lblMsgForm"
        Me.lblMsgForm.Size = New System.Drawing.Size(224, 180)
        Me.lblMsgForm.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'fpMsgFrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoValidate = System.Windows.Forms.AutoValidate.Disable
        Me.ClientSize = New System.Drawing.Size(224, 180)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblMsgForm)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.Name = "fpMsgFrm"
        Me.Text = "fpMsgFrm"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblMsgForm As System.Windows.Forms.Label

End Class
