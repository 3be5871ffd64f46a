<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fwCommes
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

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GM = New GoMaskCE.GoMaskCE()
        Me.SuspendLayout()
        '
        'GM
        '
        Me.GM.FileDef = "fwCommes.xml"
        Me.GM.Location = New System.Drawing.Point(0, 0)
        Me.GM.Name = "GM"
        Me.GM.Size = New System.Drawing.Size(237, 262)
        Me.GM.TabIndex = 0
        '
        'fwCommes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 320)
        Me.Controls.Add(Me.GM)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MinimizeBox = False
        Me.Name = "fwCommes"
        Me.Text = "fwCommes"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GM As GoMaskCE.GoMaskCE
End Class
