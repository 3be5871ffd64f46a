<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnRigenera = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtNomeDb = New System.Windows.Forms.TextBox()
        Me.txtCodAzienda = New System.Windows.Forms.TextBox()
        Me.lblNomeDb = New System.Windows.Forms.Label()
        Me.lblCodAzienda = New System.Windows.Forms.Label()
        Me.dtpDFatFin = New System.Windows.Forms.DateTimePicker()
        Me.lblDFatFin = New System.Windows.Forms.Label()
        Me.dtpDFatIni = New System.Windows.Forms.DateTimePicker()
        Me.lblDFatIni = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(300, 155)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(96, 32)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Annulla"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnRigenera
        '
        Me.btnRigenera.Location = New System.Drawing.Point(198, 155)
        Me.btnRigenera.Name = "btnRigenera"
        Me.btnRigenera.Size = New System.Drawing.Size(96, 32)
        Me.btnRigenera.TabIndex = 4
        Me.btnRigenera.Text = "Rigenera"
        Me.btnRigenera.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtNomeDb)
        Me.GroupBox1.Controls.Add(Me.txtCodAzienda)
        Me.GroupBox1.Controls.Add(Me.lblNomeDb)
        Me.GroupBox1.Controls.Add(Me.lblCodAzienda)
        Me.GroupBox1.Controls.Add(Me.dtpDFatFin)
        Me.GroupBox1.Controls.Add(Me.lblDFatFin)
        Me.GroupBox1.Controls.Add(Me.dtpDFatIni)
        Me.GroupBox1.Controls.Add(Me.lblDFatIni)
        Me.GroupBox1.Location = New System.Drawing.Point(19, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(377, 147)
        Me.GroupBox1.TabIndex = 21
        Me.GroupBox1.TabStop = False
        '
        'txtNomeDb
        '
        Me.txtNomeDb.Location = New System.Drawing.Point(131, 49)
        Me.txtNomeDb.Name = "txtNomeDb"
        Me.txtNomeDb.Size = New System.Drawing.Size(240, 22)
        Me.txtNomeDb.TabIndex = 1
        '
        'txtCodAzienda
        '
        Me.txtCodAzienda.Location = New System.Drawing.Point(131, 21)
        Me.txtCodAzienda.Name = "txtCodAzienda"
        Me.txtCodAzienda.Size = New System.Drawing.Size(73, 22)
        Me.txtCodAzienda.TabIndex = 0
        '
        'lblNomeDb
        '
        Me.lblNomeDb.AutoSize = True
        Me.lblNomeDb.Location = New System.Drawing.Point(15, 54)
        Me.lblNomeDb.Name = "lblNomeDb"
        Me.lblNomeDb.Size = New System.Drawing.Size(110, 17)
        Me.lblNomeDb.TabIndex = 26
        Me.lblNomeDb.Text = "Nome Database"
        '
        'lblCodAzienda
        '
        Me.lblCodAzienda.AutoSize = True
        Me.lblCodAzienda.Location = New System.Drawing.Point(15, 26)
        Me.lblCodAzienda.Name = "lblCodAzienda"
        Me.lblCodAzienda.Size = New System.Drawing.Size(105, 17)
        Me.lblCodAzienda.TabIndex = 25
        Me.lblCodAzienda.Text = "Codice azienda"
        '
        'dtpDFatFin
        '
        Me.dtpDFatFin.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpDFatFin.Location = New System.Drawing.Point(131, 105)
        Me.dtpDFatFin.Name = "dtpDFatFin"
        Me.dtpDFatFin.Size = New System.Drawing.Size(116, 22)
        Me.dtpDFatFin.TabIndex = 3
        '
        'lblDFatFin
        '
        Me.lblDFatFin.AutoSize = True
        Me.lblDFatFin.Location = New System.Drawing.Point(15, 110)
        Me.lblDFatFin.Name = "lblDFatFin"
        Me.lblDFatFin.Size = New System.Drawing.Size(20, 17)
        Me.lblDFatFin.TabIndex = 23
        Me.lblDFatFin.Text = "Al"
        '
        'dtpDFatIni
        '
        Me.dtpDFatIni.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpDFatIni.Location = New System.Drawing.Point(131, 77)
        Me.dtpDFatIni.Name = "dtpDFatIni"
        Me.dtpDFatIni.Size = New System.Drawing.Size(116, 22)
        Me.dtpDFatIni.TabIndex = 2
        '
        'lblDFatIni
        '
        Me.lblDFatIni.AutoSize = True
        Me.lblDFatIni.Location = New System.Drawing.Point(15, 82)
        Me.lblDFatIni.Name = "lblDFatIni"
        Me.lblDFatIni.Size = New System.Drawing.Size(76, 17)
        Me.lblDFatIni.TabIndex = 21
        Me.lblDFatIni.Text = "Fatture dal"
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(408, 194)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnRigenera)
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Rigenerazione fatture PDF"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnCancel As Button
    Friend WithEvents btnRigenera As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents dtpDFatFin As DateTimePicker
    Friend WithEvents lblDFatFin As Label
    Friend WithEvents dtpDFatIni As DateTimePicker
    Friend WithEvents lblDFatIni As Label
    Friend WithEvents txtNomeDb As TextBox
    Friend WithEvents txtCodAzienda As TextBox
    Friend WithEvents lblNomeDb As Label
    Friend WithEvents lblCodAzienda As Label
End Class
