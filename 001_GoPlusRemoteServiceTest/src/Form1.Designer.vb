<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdDoc = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.txtAzienda = New System.Windows.Forms.TextBox()
        Me.txtUtente = New System.Windows.Forms.TextBox()
        Me.txtAppId = New System.Windows.Forms.TextBox()
        Me.txtTpDoc = New System.Windows.Forms.TextBox()
        Me.lblAzienda = New System.Windows.Forms.Label()
        Me.lblUtente = New System.Windows.Forms.Label()
        Me.lblAppId = New System.Windows.Forms.Label()
        Me.lblTpDoc = New System.Windows.Forms.Label()
        Me.txtDocId = New System.Windows.Forms.TextBox()
        Me.lblDocId = New System.Windows.Forms.Label()
        Me.lblIP = New System.Windows.Forms.Label()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.lblCaId = New System.Windows.Forms.Label()
        Me.txtCaId = New System.Windows.Forms.TextBox()
        Me.CmdEti = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdDoc
        '
        Me.cmdDoc.Location = New System.Drawing.Point(9, 220)
        Me.cmdDoc.Name = "cmdDoc"
        Me.cmdDoc.Size = New System.Drawing.Size(86, 29)
        Me.cmdDoc.TabIndex = 0
        Me.cmdDoc.Text = "Documento"
        Me.cmdDoc.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(193, 220)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(86, 29)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'txtAzienda
        '
        Me.txtAzienda.Location = New System.Drawing.Point(58, 64)
        Me.txtAzienda.Name = "txtAzienda"
        Me.txtAzienda.Size = New System.Drawing.Size(132, 20)
        Me.txtAzienda.TabIndex = 5
        '
        'txtUtente
        '
        Me.txtUtente.Location = New System.Drawing.Point(58, 90)
        Me.txtUtente.Name = "txtUtente"
        Me.txtUtente.Size = New System.Drawing.Size(132, 20)
        Me.txtUtente.TabIndex = 6
        '
        'txtAppId
        '
        Me.txtAppId.Location = New System.Drawing.Point(58, 116)
        Me.txtAppId.Name = "txtAppId"
        Me.txtAppId.Size = New System.Drawing.Size(132, 20)
        Me.txtAppId.TabIndex = 7
        '
        'txtTpDoc
        '
        Me.txtTpDoc.Location = New System.Drawing.Point(58, 142)
        Me.txtTpDoc.Name = "txtTpDoc"
        Me.txtTpDoc.Size = New System.Drawing.Size(132, 20)
        Me.txtTpDoc.TabIndex = 8
        '
        'lblAzienda
        '
        Me.lblAzienda.AutoSize = True
        Me.lblAzienda.Location = New System.Drawing.Point(7, 65)
        Me.lblAzienda.Name = "lblAzienda"
        Me.lblAzienda.Size = New System.Drawing.Size(45, 13)
        Me.lblAzienda.TabIndex = 6
        Me.lblAzienda.Text = "Azienda"
        '
        'lblUtente
        '
        Me.lblUtente.AutoSize = True
        Me.lblUtente.Location = New System.Drawing.Point(7, 90)
        Me.lblUtente.Name = "lblUtente"
        Me.lblUtente.Size = New System.Drawing.Size(39, 13)
        Me.lblUtente.TabIndex = 7
        Me.lblUtente.Text = "Utente"
        '
        'lblAppId
        '
        Me.lblAppId.AutoSize = True
        Me.lblAppId.Location = New System.Drawing.Point(7, 116)
        Me.lblAppId.Name = "lblAppId"
        Me.lblAppId.Size = New System.Drawing.Size(35, 13)
        Me.lblAppId.TabIndex = 8
        Me.lblAppId.Text = "AppId"
        '
        'lblTpDoc
        '
        Me.lblTpDoc.AutoSize = True
        Me.lblTpDoc.Location = New System.Drawing.Point(7, 142)
        Me.lblTpDoc.Name = "lblTpDoc"
        Me.lblTpDoc.Size = New System.Drawing.Size(40, 13)
        Me.lblTpDoc.TabIndex = 9
        Me.lblTpDoc.Text = "TpDoc"
        '
        'txtDocId
        '
        Me.txtDocId.Location = New System.Drawing.Point(58, 168)
        Me.txtDocId.Name = "txtDocId"
        Me.txtDocId.Size = New System.Drawing.Size(132, 20)
        Me.txtDocId.TabIndex = 9
        '
        'lblDocId
        '
        Me.lblDocId.AutoSize = True
        Me.lblDocId.Location = New System.Drawing.Point(7, 168)
        Me.lblDocId.Name = "lblDocId"
        Me.lblDocId.Size = New System.Drawing.Size(36, 13)
        Me.lblDocId.TabIndex = 11
        Me.lblDocId.Text = "DocId"
        '
        'lblIP
        '
        Me.lblIP.AutoSize = True
        Me.lblIP.Location = New System.Drawing.Point(7, 13)
        Me.lblIP.Name = "lblIP"
        Me.lblIP.Size = New System.Drawing.Size(17, 13)
        Me.lblIP.TabIndex = 13
        Me.lblIP.Text = "IP"
        '
        'txtIP
        '
        Me.txtIP.Location = New System.Drawing.Point(58, 13)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(132, 20)
        Me.txtIP.TabIndex = 3
        '
        'lblPort
        '
        Me.lblPort.AutoSize = True
        Me.lblPort.Location = New System.Drawing.Point(7, 39)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(26, 13)
        Me.lblPort.TabIndex = 15
        Me.lblPort.Text = "Port"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(58, 38)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(132, 20)
        Me.txtPort.TabIndex = 4
        '
        'lblCaId
        '
        Me.lblCaId.AutoSize = True
        Me.lblCaId.Location = New System.Drawing.Point(6, 194)
        Me.lblCaId.Name = "lblCaId"
        Me.lblCaId.Size = New System.Drawing.Size(29, 13)
        Me.lblCaId.TabIndex = 20
        Me.lblCaId.Text = "CaId"
        '
        'txtCaId
        '
        Me.txtCaId.Location = New System.Drawing.Point(58, 194)
        Me.txtCaId.Name = "txtCaId"
        Me.txtCaId.Size = New System.Drawing.Size(132, 20)
        Me.txtCaId.TabIndex = 10
        '
        'CmdEti
        '
        Me.CmdEti.Location = New System.Drawing.Point(101, 220)
        Me.CmdEti.Name = "CmdEti"
        Me.CmdEti.Size = New System.Drawing.Size(86, 29)
        Me.CmdEti.TabIndex = 1
        Me.CmdEti.Text = "Etichetta"
        Me.CmdEti.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(293, 261)
        Me.Controls.Add(Me.lblCaId)
        Me.Controls.Add(Me.txtCaId)
        Me.Controls.Add(Me.CmdEti)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.lblIP)
        Me.Controls.Add(Me.txtIP)
        Me.Controls.Add(Me.lblDocId)
        Me.Controls.Add(Me.txtDocId)
        Me.Controls.Add(Me.lblTpDoc)
        Me.Controls.Add(Me.lblAppId)
        Me.Controls.Add(Me.lblUtente)
        Me.Controls.Add(Me.lblAzienda)
        Me.Controls.Add(Me.txtTpDoc)
        Me.Controls.Add(Me.txtAppId)
        Me.Controls.Add(Me.txtUtente)
        Me.Controls.Add(Me.txtAzienda)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdDoc)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Test"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdDoc As Button
    Friend WithEvents cmdCancel As Button
    Friend WithEvents txtAzienda As TextBox
    Friend WithEvents txtUtente As TextBox
    Friend WithEvents txtAppId As TextBox
    Friend WithEvents txtTpDoc As TextBox
    Friend WithEvents lblAzienda As Label
    Friend WithEvents lblUtente As Label
    Friend WithEvents lblAppId As Label
    Friend WithEvents lblTpDoc As Label
    Friend WithEvents txtDocId As TextBox
    Friend WithEvents lblDocId As Label
    Friend WithEvents lblIP As Label
    Friend WithEvents txtIP As TextBox
    Friend WithEvents lblPort As Label
    Friend WithEvents txtPort As TextBox
    Friend WithEvents lblCaId As Label
    Friend WithEvents txtCaId As TextBox
    Friend WithEvents CmdEti As Button
End Class
