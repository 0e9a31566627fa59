<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MyConfigDialog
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
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lstProfili = New System.Windows.Forms.ListBox
        Me.lblProfiloCorrente = New System.Windows.Forms.Label
        Me.cmdNuovo = New System.Windows.Forms.Button
        Me.cmdModifica = New System.Windows.Forms.Button
        Me.cmdRimuovi = New System.Windows.Forms.Button
        Me.grpImpostazioni = New System.Windows.Forms.GroupBox
        Me.txtShipPerLevel = New System.Windows.Forms.TextBox
        Me.lblShipPerLevel = New System.Windows.Forms.Label
        Me.txtLastLevel = New System.Windows.Forms.TextBox
        Me.lblLastLevel = New System.Windows.Forms.Label
        Me.txtNumTanks = New System.Windows.Forms.TextBox
        Me.lblNumTanks = New System.Windows.Forms.Label
        Me.txtNome = New System.Windows.Forms.TextBox
        Me.lblNome = New System.Windows.Forms.Label
        Me.txtProfiloCorrente = New System.Windows.Forms.TextBox
        Me.cmdChiudi = New System.Windows.Forms.Button
        Me.chkAstrohelpPresent = New System.Windows.Forms.CheckBox
        Me.grpImpostazioni.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstProfili
        '
        Me.lstProfili.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstProfili.FormattingEnabled = True
        Me.lstProfili.Location = New System.Drawing.Point(12, 38)
        Me.lstProfili.Name = "lstProfili"
        Me.lstProfili.Size = New System.Drawing.Size(214, 69)
        Me.lstProfili.TabIndex = 2
        '
        'lblProfiloCorrente
        '
        Me.lblProfiloCorrente.AutoSize = True
        Me.lblProfiloCorrente.Location = New System.Drawing.Point(12, 15)
        Me.lblProfiloCorrente.Name = "lblProfiloCorrente"
        Me.lblProfiloCorrente.Size = New System.Drawing.Size(81, 13)
        Me.lblProfiloCorrente.TabIndex = 0
        Me.lblProfiloCorrente.Text = "Profilo corrente:"
        '
        'cmdNuovo
        '
        Me.cmdNuovo.Location = New System.Drawing.Point(12, 113)
        Me.cmdNuovo.Name = "cmdNuovo"
        Me.cmdNuovo.Size = New System.Drawing.Size(67, 23)
        Me.cmdNuovo.TabIndex = 3
        Me.cmdNuovo.Text = "Nuovo"
        Me.cmdNuovo.UseVisualStyleBackColor = True
        '
        'cmdModifica
        '
        Me.cmdModifica.Location = New System.Drawing.Point(85, 113)
        Me.cmdModifica.Name = "cmdModifica"
        Me.cmdModifica.Size = New System.Drawing.Size(67, 23)
        Me.cmdModifica.TabIndex = 4
        Me.cmdModifica.Text = "Modifica"
        Me.cmdModifica.UseVisualStyleBackColor = True
        '
        'cmdRimuovi
        '
        Me.cmdRimuovi.Location = New System.Drawing.Point(158, 113)
        Me.cmdRimuovi.Name = "cmdRimuovi"
        Me.cmdRimuovi.Size = New System.Drawing.Size(67, 23)
        Me.cmdRimuovi.TabIndex = 5
        Me.cmdRimuovi.Text = "Rimuovi"
        Me.cmdRimuovi.UseVisualStyleBackColor = True
        '
        'grpImpostazioni
        '
        Me.grpImpostazioni.Controls.Add(Me.chkAstrohelpPresent)
        Me.grpImpostazioni.Controls.Add(Me.txtShipPerLevel)
        Me.grpImpostazioni.Controls.Add(Me.lblShipPerLevel)
        Me.grpImpostazioni.Controls.Add(Me.txtLastLevel)
        Me.grpImpostazioni.Controls.Add(Me.lblLastLevel)
        Me.grpImpostazioni.Controls.Add(Me.txtNumTanks)
        Me.grpImpostazioni.Controls.Add(Me.lblNumTanks)
        Me.grpImpostazioni.Controls.Add(Me.txtNome)
        Me.grpImpostazioni.Controls.Add(Me.lblNome)
        Me.grpImpostazioni.Location = New System.Drawing.Point(12, 142)
        Me.grpImpostazioni.Name = "grpImpostazioni"
        Me.grpImpostazioni.Size = New System.Drawing.Size(214, 146)
        Me.grpImpostazioni.TabIndex = 6
        Me.grpImpostazioni.TabStop = False
        Me.grpImpostazioni.Text = "Impostazioni"
        '
        'txtShipPerLevel
        '
        Me.txtShipPerLevel.Location = New System.Drawing.Point(144, 97)
        Me.txtShipPerLevel.Name = "txtShipPerLevel"
        Me.txtShipPerLevel.Size = New System.Drawing.Size(64, 20)
        Me.txtShipPerLevel.TabIndex = 7
        '
        'lblShipPerLevel
        '
        Me.lblShipPerLevel.AutoSize = True
        Me.lblShipPerLevel.Location = New System.Drawing.Point(6, 100)
        Me.lblShipPerLevel.Name = "lblShipPerLevel"
        Me.lblShipPerLevel.Size = New System.Drawing.Size(128, 13)
        Me.lblShipPerLevel.TabIndex = 6
        Me.lblShipPerLevel.Text = "Numero navi per schema:"
        '
        'txtLastLevel
        '
        Me.txtLastLevel.Location = New System.Drawing.Point(144, 71)
        Me.txtLastLevel.Name = "txtLastLevel"
        Me.txtLastLevel.Size = New System.Drawing.Size(64, 20)
        Me.txtLastLevel.TabIndex = 5
        '
        'lblLastLevel
        '
        Me.lblLastLevel.AutoSize = True
        Me.lblLastLevel.Location = New System.Drawing.Point(6, 74)
        Me.lblLastLevel.Name = "lblLastLevel"
        Me.lblLastLevel.Size = New System.Drawing.Size(83, 13)
        Me.lblLastLevel.TabIndex = 4
        Me.lblLastLevel.Text = "Numero schemi:"
        '
        'txtNumTanks
        '
        Me.txtNumTanks.Location = New System.Drawing.Point(144, 45)
        Me.txtNumTanks.Name = "txtNumTanks"
        Me.txtNumTanks.Size = New System.Drawing.Size(64, 20)
        Me.txtNumTanks.TabIndex = 3
        '
        'lblNumTanks
        '
        Me.lblNumTanks.AutoSize = True
        Me.lblNumTanks.Location = New System.Drawing.Point(6, 48)
        Me.lblNumTanks.Name = "lblNumTanks"
        Me.lblNumTanks.Size = New System.Drawing.Size(67, 13)
        Me.lblNumTanks.TabIndex = 2
        Me.lblNumTanks.Text = "Numero vite:"
        '
        'txtNome
        '
        Me.txtNome.Location = New System.Drawing.Point(87, 19)
        Me.txtNome.Name = "txtNome"
        Me.txtNome.Size = New System.Drawing.Size(121, 20)
        Me.txtNome.TabIndex = 1
        '
        'lblNome
        '
        Me.lblNome.AutoSize = True
        Me.lblNome.Location = New System.Drawing.Point(6, 22)
        Me.lblNome.Name = "lblNome"
        Me.lblNome.Size = New System.Drawing.Size(38, 13)
        Me.lblNome.TabIndex = 0
        Me.lblNome.Text = "Nome:"
        '
        'txtProfiloCorrente
        '
        Me.txtProfiloCorrente.Enabled = False
        Me.txtProfiloCorrente.Location = New System.Drawing.Point(99, 12)
        Me.txtProfiloCorrente.Name = "txtProfiloCorrente"
        Me.txtProfiloCorrente.ReadOnly = True
        Me.txtProfiloCorrente.Size = New System.Drawing.Size(127, 20)
        Me.txtProfiloCorrente.TabIndex = 1
        '
        'cmdChiudi
        '
        Me.cmdChiudi.Location = New System.Drawing.Point(159, 294)
        Me.cmdChiudi.Name = "cmdChiudi"
        Me.cmdChiudi.Size = New System.Drawing.Size(67, 23)
        Me.cmdChiudi.TabIndex = 7
        Me.cmdChiudi.Text = "Chiudi"
        '
        'chkAstrohelpPresent
        '
        Me.chkAstrohelpPresent.AutoSize = True
        Me.chkAstrohelpPresent.Location = New System.Drawing.Point(6, 123)
        Me.chkAstrohelpPresent.Name = "chkAstrohelpPresent"
        Me.chkAstrohelpPresent.Size = New System.Drawing.Size(110, 17)
        Me.chkAstrohelpPresent.TabIndex = 8
        Me.chkAstrohelpPresent.Text = "Ammetti Astrohelp"
        Me.chkAstrohelpPresent.UseVisualStyleBackColor = True
        '
        'MyConfigDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(238, 329)
        Me.Controls.Add(Me.cmdChiudi)
        Me.Controls.Add(Me.txtProfiloCorrente)
        Me.Controls.Add(Me.grpImpostazioni)
        Me.Controls.Add(Me.cmdRimuovi)
        Me.Controls.Add(Me.cmdModifica)
        Me.Controls.Add(Me.cmdNuovo)
        Me.Controls.Add(Me.lblProfiloCorrente)
        Me.Controls.Add(Me.lstProfili)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MyConfigDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Configurazione di Alien"
        Me.grpImpostazioni.ResumeLayout(False)
        Me.grpImpostazioni.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstProfili As System.Windows.Forms.ListBox
    Friend WithEvents lblProfiloCorrente As System.Windows.Forms.Label
    Friend WithEvents cmdNuovo As System.Windows.Forms.Button
    Friend WithEvents cmdModifica As System.Windows.Forms.Button
    Friend WithEvents cmdRimuovi As System.Windows.Forms.Button
    Friend WithEvents grpImpostazioni As System.Windows.Forms.GroupBox
    Friend WithEvents txtShipPerLevel As System.Windows.Forms.TextBox
    Friend WithEvents lblShipPerLevel As System.Windows.Forms.Label
    Friend WithEvents txtLastLevel As System.Windows.Forms.TextBox
    Friend WithEvents lblLastLevel As System.Windows.Forms.Label
    Friend WithEvents txtNumTanks As System.Windows.Forms.TextBox
    Friend WithEvents lblNumTanks As System.Windows.Forms.Label
    Friend WithEvents txtNome As System.Windows.Forms.TextBox
    Friend WithEvents lblNome As System.Windows.Forms.Label
    Friend WithEvents txtProfiloCorrente As System.Windows.Forms.TextBox
    Friend WithEvents cmdChiudi As System.Windows.Forms.Button
    Friend WithEvents chkAstrohelpPresent As System.Windows.Forms.CheckBox
End Class
