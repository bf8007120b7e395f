<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIIS
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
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

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Me.panel2 = New System.Windows.Forms.Panel
        Me.btn_VD_Path = New System.Windows.Forms.Button
        Me.btnFinish = New System.Windows.Forms.Button
        Me.cmbVirDir = New System.Windows.Forms.ComboBox
        Me.lblVirDir = New System.Windows.Forms.Label
        Me.btn_WS_Path = New System.Windows.Forms.Button
        Me.cmbWebSite = New System.Windows.Forms.ComboBox
        Me.lblWebSite = New System.Windows.Forms.Label
        Me.txt_WS_Name = New System.Windows.Forms.TextBox
        Me.lbl_WS_Name = New System.Windows.Forms.Label
        Me.txt_WS_Path = New System.Windows.Forms.TextBox
        Me.lbl_WS_Path = New System.Windows.Forms.Label
        Me.btnGetUser = New System.Windows.Forms.Button
        Me.btnSkip = New System.Windows.Forms.Button
        Me.btnBack = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.label5 = New System.Windows.Forms.Label
        Me.txtUser = New System.Windows.Forms.TextBox
        Me.label8 = New System.Windows.Forms.Label
        Me.panel4 = New System.Windows.Forms.Panel
        Me.btnNew = New System.Windows.Forms.Button
        Me.rdbOldInstall = New System.Windows.Forms.RadioButton
        Me.rdbNewInstall = New System.Windows.Forms.RadioButton
        Me.cmbModeIIS = New System.Windows.Forms.ComboBox
        Me.lb1 = New System.Windows.Forms.Label
        Me.panel3 = New System.Windows.Forms.Panel
        Me.rdbUser = New System.Windows.Forms.RadioButton
        Me.rdbIUSR = New System.Windows.Forms.RadioButton
        Me.btnNext = New System.Windows.Forms.Button
        Me.chkAppPool = New System.Windows.Forms.CheckBox
        Me.txtNamePool = New System.Windows.Forms.TextBox
        Me.label4 = New System.Windows.Forms.Label
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.lblPort = New System.Windows.Forms.Label
        Me.txtIP = New System.Windows.Forms.TextBox
        Me.lblIP = New System.Windows.Forms.Label
        Me.txt_VD_Name = New System.Windows.Forms.TextBox
        Me.lbl_VD_Name = New System.Windows.Forms.Label
        Me.txt_VD_Path = New System.Windows.Forms.TextBox
        Me.lbl_VD_Path = New System.Windows.Forms.Label
        Me.panel1 = New System.Windows.Forms.Panel
        Me.lblTitle = New System.Windows.Forms.Label
        Me.panel2.SuspendLayout()
        Me.panel4.SuspendLayout()
        Me.panel3.SuspendLayout()
        Me.panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'panel2
        '
        Me.panel2.Controls.Add(Me.btn_VD_Path)
        Me.panel2.Controls.Add(Me.btnFinish)
        Me.panel2.Controls.Add(Me.cmbVirDir)
        Me.panel2.Controls.Add(Me.lblVirDir)
        Me.panel2.Controls.Add(Me.btn_WS_Path)
        Me.panel2.Controls.Add(Me.cmbWebSite)
        Me.panel2.Controls.Add(Me.lblWebSite)
        Me.panel2.Controls.Add(Me.txt_WS_Name)
        Me.panel2.Controls.Add(Me.lbl_WS_Name)
        Me.panel2.Controls.Add(Me.txt_WS_Path)
        Me.panel2.Controls.Add(Me.lbl_WS_Path)
        Me.panel2.Controls.Add(Me.btnGetUser)
        Me.panel2.Controls.Add(Me.btnSkip)
        Me.panel2.Controls.Add(Me.btnBack)
        Me.panel2.Controls.Add(Me.btnCancel)
        Me.panel2.Controls.Add(Me.txtPassword)
        Me.panel2.Controls.Add(Me.label5)
        Me.panel2.Controls.Add(Me.txtUser)
        Me.panel2.Controls.Add(Me.label8)
        Me.panel2.Controls.Add(Me.panel4)
        Me.panel2.Controls.Add(Me.panel3)
        Me.panel2.Controls.Add(Me.btnNext)
        Me.panel2.Controls.Add(Me.chkAppPool)
        Me.panel2.Controls.Add(Me.txtNamePool)
        Me.panel2.Controls.Add(Me.label4)
        Me.panel2.Controls.Add(Me.txtPort)
        Me.panel2.Controls.Add(Me.lblPort)
        Me.panel2.Controls.Add(Me.txtIP)
        Me.panel2.Controls.Add(Me.lblIP)
        Me.panel2.Controls.Add(Me.txt_VD_Name)
        Me.panel2.Controls.Add(Me.lbl_VD_Name)
        Me.panel2.Controls.Add(Me.txt_VD_Path)
        Me.panel2.Controls.Add(Me.lbl_VD_Path)
        Me.panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panel2.Location = New System.Drawing.Point(0, 54)
        Me.panel2.Name = "panel2"
        Me.panel2.Size = New System.Drawing.Size(559, 388)
        Me.panel2.TabIndex = 3
        '
        'btn_VD_Path
        '
        Me.btn_VD_Path.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btn_VD_Path.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btn_VD_Path.Location = New System.Drawing.Point(520, 141)
        Me.btn_VD_Path.Margin = New System.Windows.Forms.Padding(0)
        Me.btn_VD_Path.Name = "btn_VD_Path"
        Me.btn_VD_Path.Size = New System.Drawing.Size(30, 20)
        Me.btn_VD_Path.TabIndex = 31
        Me.btn_VD_Path.Text = "..."
        Me.btn_VD_Path.UseVisualStyleBackColor = True
        '
        'btnFinish
        '
        Me.btnFinish.BackColor = System.Drawing.SystemColors.Control
        Me.btnFinish.Location = New System.Drawing.Point(208, 344)
        Me.btnFinish.Name = "btnFinish"
        Me.btnFinish.Size = New System.Drawing.Size(75, 23)
        Me.btnFinish.TabIndex = 30
        Me.btnFinish.Tag = "Back"
        Me.btnFinish.Text = "Finish"
        Me.btnFinish.UseVisualStyleBackColor = False
        Me.btnFinish.Visible = False
        '
        'cmbVirDir
        '
        Me.cmbVirDir.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVirDir.DropDownWidth = 100
        Me.cmbVirDir.FormattingEnabled = True
        Me.cmbVirDir.Location = New System.Drawing.Point(135, 83)
        Me.cmbVirDir.Name = "cmbVirDir"
        Me.cmbVirDir.Size = New System.Drawing.Size(254, 21)
        Me.cmbVirDir.TabIndex = 29
        '
        'lblVirDir
        '
        Me.lblVirDir.AutoSize = True
        Me.lblVirDir.Location = New System.Drawing.Point(21, 83)
        Me.lblVirDir.Name = "lblVirDir"
        Me.lblVirDir.Size = New System.Drawing.Size(81, 13)
        Me.lblVirDir.TabIndex = 28
        Me.lblVirDir.Text = "Virtual Directory"
        Me.lblVirDir.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'btn_WS_Path
        '
        Me.btn_WS_Path.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btn_WS_Path.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btn_WS_Path.Location = New System.Drawing.Point(520, 114)
        Me.btn_WS_Path.Margin = New System.Windows.Forms.Padding(0)
        Me.btn_WS_Path.Name = "btn_WS_Path"
        Me.btn_WS_Path.Size = New System.Drawing.Size(30, 20)
        Me.btn_WS_Path.TabIndex = 6
        Me.btn_WS_Path.Text = "..."
        Me.btn_WS_Path.UseVisualStyleBackColor = True
        '
        'cmbWebSite
        '
        Me.cmbWebSite.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbWebSite.DropDownWidth = 100
        Me.cmbWebSite.FormattingEnabled = True
        Me.cmbWebSite.Items.AddRange(New Object() {"WebSite", "Virtual Directory in existing Web Site", "Virtual Directory in new Web Site"})
        Me.cmbWebSite.Location = New System.Drawing.Point(135, 56)
        Me.cmbWebSite.Name = "cmbWebSite"
        Me.cmbWebSite.Size = New System.Drawing.Size(254, 21)
        Me.cmbWebSite.TabIndex = 1
        '
        'lblWebSite
        '
        Me.lblWebSite.AutoSize = True
        Me.lblWebSite.Location = New System.Drawing.Point(21, 56)
        Me.lblWebSite.Name = "lblWebSite"
        Me.lblWebSite.Size = New System.Drawing.Size(54, 13)
        Me.lblWebSite.TabIndex = 0
        Me.lblWebSite.Text = "Web Site "
        Me.lblWebSite.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txt_WS_Name
        '
        Me.txt_WS_Name.Location = New System.Drawing.Point(138, 114)
        Me.txt_WS_Name.Name = "txt_WS_Name"
        Me.txt_WS_Name.Size = New System.Drawing.Size(132, 20)
        Me.txt_WS_Name.TabIndex = 3
        Me.txt_WS_Name.Text = "IBrowse"
        '
        'lbl_WS_Name
        '
        Me.lbl_WS_Name.AutoSize = True
        Me.lbl_WS_Name.Location = New System.Drawing.Point(24, 114)
        Me.lbl_WS_Name.Name = "lbl_WS_Name"
        Me.lbl_WS_Name.Size = New System.Drawing.Size(85, 13)
        Me.lbl_WS_Name.TabIndex = 2
        Me.lbl_WS_Name.Text = "Web Site Name "
        Me.lbl_WS_Name.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txt_WS_Path
        '
        Me.txt_WS_Path.Location = New System.Drawing.Point(334, 114)
        Me.txt_WS_Path.Name = "txt_WS_Path"
        Me.txt_WS_Path.ReadOnly = True
        Me.txt_WS_Path.Size = New System.Drawing.Size(183, 20)
        Me.txt_WS_Path.TabIndex = 5
        Me.txt_WS_Path.Text = "c:\IBrowse"
        '
        'lbl_WS_Path
        '
        Me.lbl_WS_Path.AutoSize = True
        Me.lbl_WS_Path.Location = New System.Drawing.Point(276, 114)
        Me.lbl_WS_Path.Name = "lbl_WS_Path"
        Me.lbl_WS_Path.Size = New System.Drawing.Size(29, 13)
        Me.lbl_WS_Path.TabIndex = 4
        Me.lbl_WS_Path.Text = "Path"
        '
        'btnGetUser
        '
        Me.btnGetUser.BackColor = System.Drawing.SystemColors.Control
        Me.btnGetUser.Enabled = False
        Me.btnGetUser.Location = New System.Drawing.Point(442, 252)
        Me.btnGetUser.Name = "btnGetUser"
        Me.btnGetUser.Size = New System.Drawing.Size(75, 23)
        Me.btnGetUser.TabIndex = 21
        Me.btnGetUser.Tag = "Back"
        Me.btnGetUser.Text = "Browse"
        Me.btnGetUser.UseVisualStyleBackColor = False
        '
        'btnSkip
        '
        Me.btnSkip.BackColor = System.Drawing.SystemColors.Control
        Me.btnSkip.Location = New System.Drawing.Point(127, 344)
        Me.btnSkip.Name = "btnSkip"
        Me.btnSkip.Size = New System.Drawing.Size(75, 23)
        Me.btnSkip.TabIndex = 24
        Me.btnSkip.Tag = "Back"
        Me.btnSkip.Text = "Skip"
        Me.btnSkip.UseVisualStyleBackColor = False
        Me.btnSkip.Visible = False
        '
        'btnBack
        '
        Me.btnBack.BackColor = System.Drawing.SystemColors.Control
        Me.btnBack.Location = New System.Drawing.Point(290, 344)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(75, 23)
        Me.btnBack.TabIndex = 25
        Me.btnBack.Tag = "Back"
        Me.btnBack.Text = "Back"
        Me.btnBack.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.Location = New System.Drawing.Point(455, 344)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 27
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(138, 279)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.ReadOnly = True
        Me.txtPassword.Size = New System.Drawing.Size(264, 20)
        Me.txtPassword.TabIndex = 23
        '
        'label5
        '
        Me.label5.AutoSize = True
        Me.label5.Location = New System.Drawing.Point(24, 279)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(53, 13)
        Me.label5.TabIndex = 22
        Me.label5.Text = "Password"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(138, 252)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.ReadOnly = True
        Me.txtUser.Size = New System.Drawing.Size(264, 20)
        Me.txtUser.TabIndex = 20
        '
        'label8
        '
        Me.label8.AutoSize = True
        Me.label8.Location = New System.Drawing.Point(24, 252)
        Me.label8.Name = "label8"
        Me.label8.Size = New System.Drawing.Size(60, 13)
        Me.label8.TabIndex = 19
        Me.label8.Text = "User Name"
        '
        'panel4
        '
        Me.panel4.Controls.Add(Me.btnNew)
        Me.panel4.Controls.Add(Me.rdbOldInstall)
        Me.panel4.Controls.Add(Me.rdbNewInstall)
        Me.panel4.Controls.Add(Me.cmbModeIIS)
        Me.panel4.Controls.Add(Me.lb1)
        Me.panel4.Dock = System.Windows.Forms.DockStyle.Top
        Me.panel4.Location = New System.Drawing.Point(0, 0)
        Me.panel4.Name = "panel4"
        Me.panel4.Size = New System.Drawing.Size(559, 53)
        Me.panel4.TabIndex = 0
        '
        'btnNew
        '
        Me.btnNew.BackColor = System.Drawing.SystemColors.Control
        Me.btnNew.Location = New System.Drawing.Point(357, 3)
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Size = New System.Drawing.Size(131, 23)
        Me.btnNew.TabIndex = 30
        Me.btnNew.Tag = "Next"
        Me.btnNew.Text = "Create Multi Web Site"
        Me.btnNew.UseVisualStyleBackColor = False
        Me.btnNew.Visible = False
        '
        'rdbOldInstall
        '
        Me.rdbOldInstall.AutoSize = True
        Me.rdbOldInstall.Location = New System.Drawing.Point(195, 2)
        Me.rdbOldInstall.Name = "rdbOldInstall"
        Me.rdbOldInstall.Size = New System.Drawing.Size(114, 17)
        Me.rdbOldInstall.TabIndex = 3
        Me.rdbOldInstall.TabStop = True
        Me.rdbOldInstall.Text = "Existing Installation"
        Me.rdbOldInstall.UseVisualStyleBackColor = True
        '
        'rdbNewInstall
        '
        Me.rdbNewInstall.AutoSize = True
        Me.rdbNewInstall.Checked = True
        Me.rdbNewInstall.Location = New System.Drawing.Point(27, 3)
        Me.rdbNewInstall.Name = "rdbNewInstall"
        Me.rdbNewInstall.Size = New System.Drawing.Size(100, 17)
        Me.rdbNewInstall.TabIndex = 2
        Me.rdbNewInstall.TabStop = True
        Me.rdbNewInstall.Text = "New Installation"
        Me.rdbNewInstall.UseVisualStyleBackColor = True
        '
        'cmbModeIIS
        '
        Me.cmbModeIIS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbModeIIS.FormattingEnabled = True
        Me.cmbModeIIS.Location = New System.Drawing.Point(135, 29)
        Me.cmbModeIIS.Name = "cmbModeIIS"
        Me.cmbModeIIS.Size = New System.Drawing.Size(254, 21)
        Me.cmbModeIIS.TabIndex = 1
        '
        'lb1
        '
        Me.lb1.AutoSize = True
        Me.lb1.Location = New System.Drawing.Point(21, 32)
        Me.lb1.Name = "lb1"
        Me.lb1.Size = New System.Drawing.Size(66, 13)
        Me.lb1.TabIndex = 0
        Me.lb1.Text = "Select mode"
        '
        'panel3
        '
        Me.panel3.Controls.Add(Me.rdbUser)
        Me.panel3.Controls.Add(Me.rdbIUSR)
        Me.panel3.Location = New System.Drawing.Point(6, 222)
        Me.panel3.Name = "panel3"
        Me.panel3.Size = New System.Drawing.Size(511, 24)
        Me.panel3.TabIndex = 18
        '
        'rdbUser
        '
        Me.rdbUser.AutoSize = True
        Me.rdbUser.Location = New System.Drawing.Point(192, 3)
        Me.rdbUser.Name = "rdbUser"
        Me.rdbUser.Size = New System.Drawing.Size(92, 17)
        Me.rdbUser.TabIndex = 1
        Me.rdbUser.TabStop = True
        Me.rdbUser.Text = "Selected User"
        Me.rdbUser.UseVisualStyleBackColor = True
        '
        'rdbIUSR
        '
        Me.rdbIUSR.AutoSize = True
        Me.rdbIUSR.Checked = True
        Me.rdbIUSR.Location = New System.Drawing.Point(24, 4)
        Me.rdbIUSR.Name = "rdbIUSR"
        Me.rdbIUSR.Size = New System.Drawing.Size(141, 17)
        Me.rdbIUSR.TabIndex = 0
        Me.rdbIUSR.TabStop = True
        Me.rdbIUSR.Text = "Default (IUSR_Machine)"
        Me.rdbIUSR.UseVisualStyleBackColor = True
        '
        'btnNext
        '
        Me.btnNext.BackColor = System.Drawing.SystemColors.Control
        Me.btnNext.Location = New System.Drawing.Point(372, 344)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(75, 23)
        Me.btnNext.TabIndex = 26
        Me.btnNext.Tag = "Next"
        Me.btnNext.Text = "Next"
        Me.btnNext.UseVisualStyleBackColor = False
        '
        'chkAppPool
        '
        Me.chkAppPool.AutoSize = True
        Me.chkAppPool.Checked = True
        Me.chkAppPool.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAppPool.Location = New System.Drawing.Point(27, 196)
        Me.chkAppPool.Name = "chkAppPool"
        Me.chkAppPool.Size = New System.Drawing.Size(102, 17)
        Me.chkAppPool.TabIndex = 15
        Me.chkAppPool.Text = "Application Pool"
        Me.chkAppPool.UseVisualStyleBackColor = True
        '
        'txtNamePool
        '
        Me.txtNamePool.Location = New System.Drawing.Point(234, 196)
        Me.txtNamePool.Name = "txtNamePool"
        Me.txtNamePool.Size = New System.Drawing.Size(283, 20)
        Me.txtNamePool.TabIndex = 17
        Me.txtNamePool.Text = "IBrowse"
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Location = New System.Drawing.Point(135, 196)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(90, 13)
        Me.label4.TabIndex = 16
        Me.label4.Text = "Application Name"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(138, 170)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(51, 20)
        Me.txtPort.TabIndex = 12
        Me.txtPort.Text = "80"
        '
        'lblPort
        '
        Me.lblPort.AutoSize = True
        Me.lblPort.Location = New System.Drawing.Point(24, 170)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(50, 13)
        Me.lblPort.TabIndex = 11
        Me.lblPort.Text = "TCP Port"
        '
        'txtIP
        '
        Me.txtIP.Location = New System.Drawing.Point(334, 170)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(183, 20)
        Me.txtIP.TabIndex = 14
        '
        'lblIP
        '
        Me.lblIP.AutoSize = True
        Me.lblIP.Location = New System.Drawing.Point(276, 170)
        Me.lblIP.Name = "lblIP"
        Me.lblIP.Size = New System.Drawing.Size(52, 13)
        Me.lblIP.TabIndex = 13
        Me.lblIP.Text = "IP Adress"
        '
        'txt_VD_Name
        '
        Me.txt_VD_Name.Location = New System.Drawing.Point(138, 141)
        Me.txt_VD_Name.Name = "txt_VD_Name"
        Me.txt_VD_Name.Size = New System.Drawing.Size(132, 20)
        Me.txt_VD_Name.TabIndex = 8
        Me.txt_VD_Name.Text = "IBrowse"
        '
        'lbl_VD_Name
        '
        Me.lbl_VD_Name.AutoSize = True
        Me.lbl_VD_Name.Location = New System.Drawing.Point(24, 141)
        Me.lbl_VD_Name.Name = "lbl_VD_Name"
        Me.lbl_VD_Name.Size = New System.Drawing.Size(115, 13)
        Me.lbl_VD_Name.TabIndex = 7
        Me.lbl_VD_Name.Text = "Virtual Directory Name "
        Me.lbl_VD_Name.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txt_VD_Path
        '
        Me.txt_VD_Path.Location = New System.Drawing.Point(334, 141)
        Me.txt_VD_Path.Name = "txt_VD_Path"
        Me.txt_VD_Path.ReadOnly = True
        Me.txt_VD_Path.Size = New System.Drawing.Size(183, 20)
        Me.txt_VD_Path.TabIndex = 10
        Me.txt_VD_Path.Text = "c:\IBrowse"
        '
        'lbl_VD_Path
        '
        Me.lbl_VD_Path.AutoSize = True
        Me.lbl_VD_Path.Location = New System.Drawing.Point(276, 141)
        Me.lbl_VD_Path.Name = "lbl_VD_Path"
        Me.lbl_VD_Path.Size = New System.Drawing.Size(29, 13)
        Me.lbl_VD_Path.TabIndex = 9
        Me.lbl_VD_Path.Text = "Path"
        '
        'panel1
        '
        Me.panel1.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.panel1.Controls.Add(Me.lblTitle)
        Me.panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.panel1.Location = New System.Drawing.Point(0, 0)
        Me.panel1.Name = "panel1"
        Me.panel1.Size = New System.Drawing.Size(559, 54)
        Me.panel1.TabIndex = 2
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(13, 4)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(127, 15)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "IIS Server Installation"
        '
        'frmIIS
        '
        Me.AcceptButton = Me.btnNext
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(559, 442)
        Me.Controls.Add(Me.panel2)
        Me.Controls.Add(Me.panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmIIS"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "IBrowse"
        Me.panel2.ResumeLayout(False)
        Me.panel2.PerformLayout()
        Me.panel4.ResumeLayout(False)
        Me.panel4.PerformLayout()
        Me.panel3.ResumeLayout(False)
        Me.panel3.PerformLayout()
        Me.panel1.ResumeLayout(False)
        Me.panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents panel2 As System.Windows.Forms.Panel
    Private WithEvents txtPassword As System.Windows.Forms.TextBox
    Private WithEvents label5 As System.Windows.Forms.Label
    Private WithEvents txtUser As System.Windows.Forms.TextBox
    Private WithEvents label8 As System.Windows.Forms.Label
    Private WithEvents panel4 As System.Windows.Forms.Panel
    Private WithEvents panel3 As System.Windows.Forms.Panel
    Private WithEvents rdbUser As System.Windows.Forms.RadioButton
    Private WithEvents rdbIUSR As System.Windows.Forms.RadioButton
    Private WithEvents btnNext As System.Windows.Forms.Button
    Private WithEvents chkAppPool As System.Windows.Forms.CheckBox
    Private WithEvents txtNamePool As System.Windows.Forms.TextBox
    Private WithEvents label4 As System.Windows.Forms.Label
    Private WithEvents txtPort As System.Windows.Forms.TextBox
    Private WithEvents lblPort As System.Windows.Forms.Label
    Private WithEvents txtIP As System.Windows.Forms.TextBox
    Private WithEvents lblIP As System.Windows.Forms.Label
    Private WithEvents txt_VD_Name As System.Windows.Forms.TextBox
    Private WithEvents lbl_VD_Name As System.Windows.Forms.Label
    Private WithEvents txt_VD_Path As System.Windows.Forms.TextBox
    Private WithEvents lbl_VD_Path As System.Windows.Forms.Label
    Private WithEvents panel1 As System.Windows.Forms.Panel
    Private WithEvents lblTitle As System.Windows.Forms.Label
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnBack As System.Windows.Forms.Button
    Private WithEvents lb1 As System.Windows.Forms.Label
    Private WithEvents btnSkip As System.Windows.Forms.Button
    Private WithEvents btnGetUser As System.Windows.Forms.Button
    Private WithEvents txt_WS_Name As System.Windows.Forms.TextBox
    Private WithEvents lbl_WS_Name As System.Windows.Forms.Label
    Private WithEvents txt_WS_Path As System.Windows.Forms.TextBox
    Private WithEvents lbl_WS_Path As System.Windows.Forms.Label
    Friend WithEvents cmbModeIIS As System.Windows.Forms.ComboBox
    Private WithEvents lblWebSite As System.Windows.Forms.Label
    Friend WithEvents cmbWebSite As System.Windows.Forms.ComboBox
    Friend WithEvents btn_WS_Path As System.Windows.Forms.Button
    Private WithEvents rdbOldInstall As System.Windows.Forms.RadioButton
    Private WithEvents rdbNewInstall As System.Windows.Forms.RadioButton
    Friend WithEvents cmbVirDir As System.Windows.Forms.ComboBox
    Private WithEvents lblVirDir As System.Windows.Forms.Label
    Private WithEvents btnNew As System.Windows.Forms.Button
    Private WithEvents btnFinish As System.Windows.Forms.Button
    Friend WithEvents btn_VD_Path As System.Windows.Forms.Button
End Class
