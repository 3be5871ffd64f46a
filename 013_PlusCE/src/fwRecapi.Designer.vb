<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fwRecapi
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GM = New GoMaskCE.GoMaskCE
        Me.SuspendLayout()
        '
        'GM
        '
        Me.GM.FileDef = "fwRecapi.xml"
        Me.GM.Location = New System.Drawing.Point(0, 0)
        Me.GM.Name = "GM"
        Me.GM.Size = New System.Drawing.Size(237, 262)
        Me.GM.TabIndex = 0
        '
        'fwRecapi
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 320)
        Me.Controls.Add(Me.GM)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.MinimizeBox = False
        Me.Name = "fwRecapi"
        Me.Text = "fwCliFor"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GM As GoMaskCE.GoMaskCE

End Class
