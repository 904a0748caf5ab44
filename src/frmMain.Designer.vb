Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btnConectare As System.Windows.Forms.Button
    Friend WithEvents prgEtape As System.Windows.Forms.ProgressBar
    Friend WithEvents lblEtapa As System.Windows.Forms.Label
    Friend WithEvents lblLog As System.Windows.Forms.Label
    Friend WithEvents txtLog As System.Windows.Forms.TextBox

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblFolder = New System.Windows.Forms.Label()
        Me.txtFolder = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.lblCUI = New System.Windows.Forms.Label()
        Me.txtCUI = New System.Windows.Forms.TextBox()
        Me.lblCodDosar = New System.Windows.Forms.Label()
        Me.cmbCodDosar = New System.Windows.Forms.ComboBox()
        Me.chkSuprascriere = New System.Windows.Forms.CheckBox()
        Me.chkExcel = New System.Windows.Forms.CheckBox()
        Me.grpEtape = New System.Windows.Forms.GroupBox()
        Me.chkBalante = New System.Windows.Forms.CheckBox()
        Me.chkRJ = New System.Windows.Forms.CheckBox()
        Me.chkClienti = New System.Windows.Forms.CheckBox()
        Me.chkVanzari = New System.Windows.Forms.CheckBox()
        Me.chkFurnizori = New System.Windows.Forms.CheckBox()
        Me.chkAchizitii = New System.Windows.Forms.CheckBox()
        Me.chkTaxe = New System.Windows.Forms.CheckBox()
        Me.chkPlati = New System.Windows.Forms.CheckBox()
        Me.btnProcesare = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnConectare = New System.Windows.Forms.Button()
        Me.prgEtape = New System.Windows.Forms.ProgressBar()
        Me.lblEtapa = New System.Windows.Forms.Label()
        Me.lblLog = New System.Windows.Forms.Label()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.grpEtape.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblFolder
        '
        Me.lblFolder.AutoSize = True
        Me.lblFolder.Location = New System.Drawing.Point(13, 59)
        Me.lblFolder.Name = "lblFolder"
        Me.lblFolder.Size = New System.Drawing.Size(139, 15)
        Me.lblFolder.TabIndex = 0
        Me.lblFolder.Text = "Folder (PDF/XML SAF-T):"
        '
        'txtFolder
        '
        Me.txtFolder.Location = New System.Drawing.Point(158, 56)
        Me.txtFolder.Name = "txtFolder"
        Me.txtFolder.ReadOnly = True
        Me.txtFolder.Size = New System.Drawing.Size(420, 23)
        Me.txtFolder.TabIndex = 1
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(584, 56)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(35, 25)
        Me.btnBrowse.TabIndex = 2
        Me.btnBrowse.Text = "..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'lblCUI
        '
        Me.lblCUI.AutoSize = True
        Me.lblCUI.Location = New System.Drawing.Point(13, 99)
        Me.lblCUI.Name = "lblCUI"
        Me.lblCUI.Size = New System.Drawing.Size(255, 15)
        Me.lblCUI.TabIndex = 3
        Me.lblCUI.Text = "Identificator procesare (de exemplu CUI Firma):"
        '
        'txtCUI
        '
        Me.txtCUI.Location = New System.Drawing.Point(270, 96)
        Me.txtCUI.Name = "txtCUI"
        Me.txtCUI.Size = New System.Drawing.Size(162, 23)
        Me.txtCUI.TabIndex = 4
        '
        'lblCodDosar
        '
        Me.lblCodDosar.AutoSize = True
        Me.lblCodDosar.Location = New System.Drawing.Point(13, 139)
        Me.lblCodDosar.Name = "lblCodDosar"
        Me.lblCodDosar.Size = New System.Drawing.Size(40, 15)
        Me.lblCodDosar.TabIndex = 5
        Me.lblCodDosar.Text = "Dosar:"
        '
        'cmbCodDosar
        '
        Me.cmbCodDosar.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCodDosar.Location = New System.Drawing.Point(83, 136)
        Me.cmbCodDosar.Name = "cmbCodDosar"
        Me.cmbCodDosar.Size = New System.Drawing.Size(536, 23)
        Me.cmbCodDosar.TabIndex = 6
        '
        'chkSuprascriere
        '
        Me.chkSuprascriere.AutoSize = True
        Me.chkSuprascriere.Checked = True
        Me.chkSuprascriere.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSuprascriere.Location = New System.Drawing.Point(645, 280)
        Me.chkSuprascriere.Name = "chkSuprascriere"
        Me.chkSuprascriere.Size = New System.Drawing.Size(124, 19)
        Me.chkSuprascriere.TabIndex = 7
        Me.chkSuprascriere.Text = "Suprascriere fisiere"
        Me.chkSuprascriere.UseVisualStyleBackColor = True
        '
        'chkExcel
        '
        Me.chkExcel.AutoSize = True
        Me.chkExcel.Checked = True
        Me.chkExcel.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkExcel.Location = New System.Drawing.Point(13, 280)
        Me.chkExcel.Name = "chkExcel"
        Me.chkExcel.Size = New System.Drawing.Size(212, 19)
        Me.chkExcel.TabIndex = 16
        Me.chkExcel.Text = "Genereaza si fisiere Excel (XLSX)"
        Me.chkExcel.UseVisualStyleBackColor = True
        '
        'grpEtape
        '
        Me.grpEtape.Controls.Add(Me.chkBalante)
        Me.grpEtape.Controls.Add(Me.chkRJ)
        Me.grpEtape.Controls.Add(Me.chkClienti)
        Me.grpEtape.Controls.Add(Me.chkVanzari)
        Me.grpEtape.Controls.Add(Me.chkFurnizori)
        Me.grpEtape.Controls.Add(Me.chkAchizitii)
        Me.grpEtape.Controls.Add(Me.chkTaxe)
        Me.grpEtape.Controls.Add(Me.chkPlati)
        Me.grpEtape.Location = New System.Drawing.Point(633, 55)
        Me.grpEtape.Name = "grpEtape"
        Me.grpEtape.Size = New System.Drawing.Size(160, 219)
        Me.grpEtape.TabIndex = 14
        Me.grpEtape.TabStop = False
        Me.grpEtape.Text = "Etape procesare"
        '
        'chkBalante
        '
        Me.chkBalante.AutoSize = True
        Me.chkBalante.Checked = True
        Me.chkBalante.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBalante.Location = New System.Drawing.Point(12, 24)
        Me.chkBalante.Name = "chkBalante"
        Me.chkBalante.Size = New System.Drawing.Size(77, 19)
        Me.chkBalante.TabIndex = 0
        Me.chkBalante.Text = "1. Balante"
        Me.chkBalante.UseVisualStyleBackColor = True
        '
        'chkRJ
        '
        Me.chkRJ.AutoSize = True
        Me.chkRJ.Checked = True
        Me.chkRJ.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRJ.Location = New System.Drawing.Point(12, 48)
        Me.chkRJ.Name = "chkRJ"
        Me.chkRJ.Size = New System.Drawing.Size(115, 19)
        Me.chkRJ.TabIndex = 1
        Me.chkRJ.Text = "2. Registru Jurnal"
        Me.chkRJ.UseVisualStyleBackColor = True
        '
        'chkClienti
        '
        Me.chkClienti.AutoSize = True
        Me.chkClienti.Checked = True
        Me.chkClienti.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkClienti.Location = New System.Drawing.Point(12, 72)
        Me.chkClienti.Name = "chkClienti"
        Me.chkClienti.Size = New System.Drawing.Size(72, 19)
        Me.chkClienti.TabIndex = 2
        Me.chkClienti.Text = "3. Clienti"
        Me.chkClienti.UseVisualStyleBackColor = True
        '
        'chkVanzari
        '
        Me.chkVanzari.AutoSize = True
        Me.chkVanzari.Checked = True
        Me.chkVanzari.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkVanzari.Location = New System.Drawing.Point(12, 96)
        Me.chkVanzari.Name = "chkVanzari"
        Me.chkVanzari.Size = New System.Drawing.Size(75, 19)
        Me.chkVanzari.TabIndex = 3
        Me.chkVanzari.Text = "4. Vanzari"
        Me.chkVanzari.UseVisualStyleBackColor = True
        '
        'chkFurnizori
        '
        Me.chkFurnizori.AutoSize = True
        Me.chkFurnizori.Checked = True
        Me.chkFurnizori.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFurnizori.Location = New System.Drawing.Point(12, 120)
        Me.chkFurnizori.Name = "chkFurnizori"
        Me.chkFurnizori.Size = New System.Drawing.Size(84, 19)
        Me.chkFurnizori.TabIndex = 4
        Me.chkFurnizori.Text = "5. Furnizori"
        Me.chkFurnizori.UseVisualStyleBackColor = True
        '
        'chkAchizitii
        '
        Me.chkAchizitii.AutoSize = True
        Me.chkAchizitii.Checked = True
        Me.chkAchizitii.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAchizitii.Location = New System.Drawing.Point(12, 144)
        Me.chkAchizitii.Name = "chkAchizitii"
        Me.chkAchizitii.Size = New System.Drawing.Size(80, 19)
        Me.chkAchizitii.TabIndex = 5
        Me.chkAchizitii.Text = "6. Achizitii"
        Me.chkAchizitii.UseVisualStyleBackColor = True
        '
        'chkTaxe
        '
        Me.chkTaxe.AutoSize = True
        Me.chkTaxe.Checked = True
        Me.chkTaxe.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTaxe.Location = New System.Drawing.Point(12, 192)
        Me.chkTaxe.Name = "chkTaxe"
        Me.chkTaxe.Size = New System.Drawing.Size(93, 19)
        Me.chkTaxe.TabIndex = 7
        Me.chkTaxe.Text = "8. Taxe (TVA)"
        Me.chkTaxe.UseVisualStyleBackColor = True
        '
        'chkPlati
        '
        Me.chkPlati.AutoSize = True
        Me.chkPlati.Checked = True
        Me.chkPlati.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPlati.Location = New System.Drawing.Point(12, 168)
        Me.chkPlati.Name = "chkPlati"
        Me.chkPlati.Size = New System.Drawing.Size(106, 19)
        Me.chkPlati.TabIndex = 6
        Me.chkPlati.Text = "7. Plati/Incasari"
        Me.chkPlati.UseVisualStyleBackColor = True
        '
        'btnProcesare
        '
        Me.btnProcesare.Location = New System.Drawing.Point(13, 190)
        Me.btnProcesare.Name = "btnProcesare"
        Me.btnProcesare.Size = New System.Drawing.Size(130, 35)
        Me.btnProcesare.TabIndex = 8
        Me.btnProcesare.Text = "Procesare date"
        Me.btnProcesare.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(158, 190)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(100, 35)
        Me.btnExit.TabIndex = 9
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnConectare
        '
        Me.btnConectare.Location = New System.Drawing.Point(13, 235)
        Me.btnConectare.Name = "btnConectare"
        Me.btnConectare.Size = New System.Drawing.Size(130, 35)
        Me.btnConectare.TabIndex = 17
        Me.btnConectare.Text = "Conectare"
        Me.btnConectare.UseVisualStyleBackColor = True
        '
        'prgEtape
        '
        Me.prgEtape.Location = New System.Drawing.Point(20, 311)
        Me.prgEtape.Maximum = 100
        Me.prgEtape.Name = "prgEtape"
        Me.prgEtape.Size = New System.Drawing.Size(773, 20)
        Me.prgEtape.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.prgEtape.TabIndex = 10
        '
        'lblEtapa
        '
        Me.lblEtapa.AutoSize = True
        Me.lblEtapa.ForeColor = System.Drawing.Color.DarkBlue
        Me.lblEtapa.Location = New System.Drawing.Point(20, 334)
        Me.lblEtapa.Name = "lblEtapa"
        Me.lblEtapa.Size = New System.Drawing.Size(37, 15)
        Me.lblEtapa.TabIndex = 11
        Me.lblEtapa.Text = "          "
        '
        'lblLog
        '
        Me.lblLog.AutoSize = True
        Me.lblLog.Location = New System.Drawing.Point(20, 352)
        Me.lblLog.Name = "lblLog"
        Me.lblLog.Size = New System.Drawing.Size(30, 15)
        Me.lblLog.TabIndex = 12
        Me.lblLog.Text = "Log:"
        '
        'txtLog
        '
        Me.txtLog.BackColor = System.Drawing.Color.White
        Me.txtLog.Font = New System.Drawing.Font("Consolas", 9.0!)
        Me.txtLog.Location = New System.Drawing.Point(20, 369)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(773, 152)
        Me.txtLog.TabIndex = 13
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ControlLight
        Me.Panel1.Controls.Add(Me.LinkLabel1)
        Me.Panel1.Controls.Add(Me.LinkLabel2)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(815, 43)
        Me.Panel1.TabIndex = 15
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(12, 15)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(173, 15)
        Me.LinkLabel1.TabIndex = 1
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "PRIRATIA Audit Manager - SAFT"
        '
        'LinkLabel2
        '
        Me.LinkLabel2.AutoSize = True
        Me.LinkLabel2.Location = New System.Drawing.Point(196, 15)
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.Size = New System.Drawing.Size(107, 15)
        Me.LinkLabel2.TabIndex = 1
        Me.LinkLabel2.TabStop = True
        Me.LinkLabel2.Text = "Manual de utilizare"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.logo_complet_mic
        Me.PictureBox1.Location = New System.Drawing.Point(511, 6)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(296, 33)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(815, 530)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblFolder)
        Me.Controls.Add(Me.txtFolder)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.lblCUI)
        Me.Controls.Add(Me.txtCUI)
        Me.Controls.Add(Me.lblCodDosar)
        Me.Controls.Add(Me.cmbCodDosar)
        Me.Controls.Add(Me.chkSuprascriere)
        Me.Controls.Add(Me.chkExcel)
        Me.Controls.Add(Me.grpEtape)
        Me.Controls.Add(Me.btnProcesare)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnConectare)
        Me.Controls.Add(Me.prgEtape)
        Me.Controls.Add(Me.lblEtapa)
        Me.Controls.Add(Me.lblLog)
        Me.Controls.Add(Me.txtLog)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PRIRATIA Audit Manager SAFT"
        Me.grpEtape.ResumeLayout(False)
        Me.grpEtape.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblFolder As System.Windows.Forms.Label
    Friend WithEvents txtFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents lblCUI As System.Windows.Forms.Label
    Friend WithEvents txtCUI As System.Windows.Forms.TextBox
    Friend WithEvents lblCodDosar As System.Windows.Forms.Label
    Friend WithEvents cmbCodDosar As System.Windows.Forms.ComboBox
    Friend WithEvents chkSuprascriere As System.Windows.Forms.CheckBox
    Friend WithEvents chkExcel As System.Windows.Forms.CheckBox
    Friend WithEvents grpEtape As System.Windows.Forms.GroupBox
    Friend WithEvents chkBalante As System.Windows.Forms.CheckBox
    Friend WithEvents chkRJ As System.Windows.Forms.CheckBox
    Friend WithEvents chkClienti As System.Windows.Forms.CheckBox
    Friend WithEvents chkVanzari As System.Windows.Forms.CheckBox
    Friend WithEvents chkFurnizori As System.Windows.Forms.CheckBox
    Friend WithEvents chkAchizitii As System.Windows.Forms.CheckBox
    Friend WithEvents chkPlati As System.Windows.Forms.CheckBox
    Friend WithEvents chkTaxe As System.Windows.Forms.CheckBox
    Friend WithEvents btnProcesare As System.Windows.Forms.Button
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents LinkLabel1 As LinkLabel
    Friend WithEvents LinkLabel2 As LinkLabel
End Class
