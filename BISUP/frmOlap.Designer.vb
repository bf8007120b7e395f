<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOlap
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
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnDefault = New System.Windows.Forms.Button()
        Me.chkFirstInstallation = New System.Windows.Forms.CheckBox()
        Me.btnFinish = New System.Windows.Forms.Button()
        Me.btnSkip = New System.Windows.Forms.Button()
        Me.lblWait = New System.Windows.Forms.Label()
        Me.btnServerName = New System.Windows.Forms.Button()
        Me.cmbLanguage = New System.Windows.Forms.ComboBox()
        Me.lblLanguage = New System.Windows.Forms.Label()
        Me.btnDataPath = New System.Windows.Forms.Button()
        Me.txtDataPath = New System.Windows.Forms.TextBox()
        Me.lblDataPath = New System.Windows.Forms.Label()
        Me.cmbDatabase = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbAuthentication = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbServerName = New System.Windows.Forms.ComboBox()
        Me.btnBack = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.label5 = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.label8 = New System.Windows.Forms.Label()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.label3 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnDefault)
        Me.Panel1.Controls.Add(Me.chkFirstInstallation)
        Me.Panel1.Controls.Add(Me.btnFinish)
        Me.Panel1.Controls.Add(Me.btnSkip)
        Me.Panel1.Controls.Add(Me.lblWait)
        Me.Panel1.Controls.Add(Me.btnServerName)
        Me.Panel1.Controls.Add(Me.cmbLanguage)
        Me.Panel1.Controls.Add(Me.lblLanguage)
        Me.Panel1.Controls.Add(Me.btnDataPath)
        Me.Panel1.Controls.Add(Me.txtDataPath)
        Me.Panel1.Controls.Add(Me.lblDataPath)
        Me.Panel1.Controls.Add(Me.cmbDatabase)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.cmbAuthentication)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.cmbServerName)
        Me.Panel1.Controls.Add(Me.btnBack)
        Me.Panel1.Controls.Add(Me.btnCancel)
        Me.Panel1.Controls.Add(Me.txtPassword)
        Me.Panel1.Controls.Add(Me.label5)
        Me.Panel1.Controls.Add(Me.txtUser)
        Me.Panel1.Controls.Add(Me.label8)
        Me.Panel1.Controls.Add(Me.btnNext)
        Me.Panel1.Controls.Add(Me.label3)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 53)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(495, 274)
        Me.Panel1.TabIndex = 0
        '
        'btnDefault
        '
        Me.btnDefault.BackColor = System.Drawing.SystemColors.Control
        Me.btnDefault.Location = New System.Drawing.Point(374, 174)
        Me.btnDefault.Name = "btnDefault"
        Me.btnDefault.Size = New System.Drawing.Size(75, 23)
        Me.btnDefault.TabIndex = 48
        Me.btnDefault.Tag = "Back"
        Me.btnDefault.Text = "Default"
        Me.btnDefault.UseVisualStyleBackColor = False
        Me.btnDefault.Visible = False
        '
        'chkFirstInstallation
        '
        Me.chkFirstInstallation.AutoSize = True
        Me.chkFirstInstallation.Location = New System.Drawing.Point(121, 6)
        Me.chkFirstInstallation.Name = "chkFirstInstallation"
        Me.chkFirstInstallation.Size = New System.Drawing.Size(148, 17)
        Me.chkFirstInstallation.TabIndex = 47
        Me.chkFirstInstallation.Text = "Database does NOT exist"
        Me.chkFirstInstallation.UseVisualStyleBackColor = True
        '
        'btnFinish
        '
        Me.btnFinish.BackColor = System.Drawing.SystemColors.Control
        Me.btnFinish.Location = New System.Drawing.Point(151, 243)
        Me.btnFinish.Name = "btnFinish"
        Me.btnFinish.Size = New System.Drawing.Size(75, 23)
        Me.btnFinish.TabIndex = 37
        Me.btnFinish.Tag = "Back"
        Me.btnFinish.Text = "Finish"
        Me.btnFinish.UseVisualStyleBackColor = False
        Me.btnFinish.Visible = False
        '
        'btnSkip
        '
        Me.btnSkip.BackColor = System.Drawing.SystemColors.Control
        Me.btnSkip.Location = New System.Drawing.Point(70, 243)
        Me.btnSkip.Name = "btnSkip"
        Me.btnSkip.Size = New System.Drawing.Size(75, 23)
        Me.btnSkip.TabIndex = 36
        Me.btnSkip.Tag = "Back"
        Me.btnSkip.Text = "Skip"
        Me.btnSkip.UseVisualStyleBackColor = False
        Me.btnSkip.Visible = False
        '
        'lblWait
        '
        Me.lblWait.BackColor = System.Drawing.Color.Silver
        Me.lblWait.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblWait.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.lblWait.ForeColor = System.Drawing.SystemColors.Highlight
        Me.lblWait.Location = New System.Drawing.Point(149, 60)
        Me.lblWait.Name = "lblWait"
        Me.lblWait.Size = New System.Drawing.Size(266, 79)
        Me.lblWait.TabIndex = 35
        Me.lblWait.Text = "In Process. Please Wait..."
        Me.lblWait.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblWait.UseWaitCursor = True
        Me.lblWait.Visible = False
        '
        'btnServerName
        '
        Me.btnServerName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btnServerName.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnServerName.Location = New System.Drawing.Point(453, 39)
        Me.btnServerName.Margin = New System.Windows.Forms.Padding(0)
        Me.btnServerName.Name = "btnServerName"
        Me.btnServerName.Size = New System.Drawing.Size(30, 20)
        Me.btnServerName.TabIndex = 1
        Me.btnServerName.Text = "..."
        Me.btnServerName.UseVisualStyleBackColor = True
        '
        'cmbLanguage
        '
        Me.cmbLanguage.FormattingEnabled = True
        Me.cmbLanguage.Items.AddRange(New Object() {"English", "Hebrew", "French", "Dutch", "Romania"})
        Me.cmbLanguage.Location = New System.Drawing.Point(121, 200)
        Me.cmbLanguage.Name = "cmbLanguage"
        Me.cmbLanguage.Size = New System.Drawing.Size(362, 21)
        Me.cmbLanguage.TabIndex = 9
        '
        'lblLanguage
        '
        Me.lblLanguage.AutoSize = True
        Me.lblLanguage.Location = New System.Drawing.Point(19, 200)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(55, 13)
        Me.lblLanguage.TabIndex = 34
        Me.lblLanguage.Text = "Language"
        '
        'btnDataPath
        '
        Me.btnDataPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btnDataPath.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnDataPath.Location = New System.Drawing.Point(453, 177)
        Me.btnDataPath.Margin = New System.Windows.Forms.Padding(0)
        Me.btnDataPath.Name = "btnDataPath"
        Me.btnDataPath.Size = New System.Drawing.Size(30, 20)
        Me.btnDataPath.TabIndex = 8
        Me.btnDataPath.Text = "..."
        Me.btnDataPath.UseVisualStyleBackColor = True
        Me.btnDataPath.Visible = False
        '
        'txtDataPath
        '
        Me.txtDataPath.Location = New System.Drawing.Point(121, 174)
        Me.txtDataPath.Name = "txtDataPath"
        Me.txtDataPath.ReadOnly = True
        Me.txtDataPath.Size = New System.Drawing.Size(247, 20)
        Me.txtDataPath.TabIndex = 7
        Me.txtDataPath.Visible = False
        '
        'lblDataPath
        '
        Me.lblDataPath.AutoSize = True
        Me.lblDataPath.Location = New System.Drawing.Point(19, 174)
        Me.lblDataPath.Name = "lblDataPath"
        Me.lblDataPath.Size = New System.Drawing.Size(66, 13)
        Me.lblDataPath.TabIndex = 31
        Me.lblDataPath.Text = "DB Location"
        Me.lblDataPath.Visible = False
        '
        'cmbDatabase
        '
        Me.cmbDatabase.Enabled = False
        Me.cmbDatabase.FormattingEnabled = True
        Me.cmbDatabase.Location = New System.Drawing.Point(121, 147)
        Me.cmbDatabase.Name = "cmbDatabase"
        Me.cmbDatabase.Size = New System.Drawing.Size(360, 21)
        Me.cmbDatabase.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(19, 147)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 13)
        Me.Label4.TabIndex = 29
        Me.Label4.Text = "Database"
        '
        'cmbAuthentication
        '
        Me.cmbAuthentication.Enabled = False
        Me.cmbAuthentication.FormattingEnabled = True
        Me.cmbAuthentication.Items.AddRange(New Object() {"SQL Server Authentication", "Windows Authentication"})
        Me.cmbAuthentication.Location = New System.Drawing.Point(121, 65)
        Me.cmbAuthentication.Name = "cmbAuthentication"
        Me.cmbAuthentication.Size = New System.Drawing.Size(362, 21)
        Me.cmbAuthentication.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(19, 65)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(106, 13)
        Me.Label1.TabIndex = 27
        Me.Label1.Text = "OLAP Authentication"
        '
        'cmbServerName
        '
        Me.cmbServerName.FormattingEnabled = True
        Me.cmbServerName.Location = New System.Drawing.Point(121, 38)
        Me.cmbServerName.Name = "cmbServerName"
        Me.cmbServerName.Size = New System.Drawing.Size(329, 21)
        Me.cmbServerName.TabIndex = 0
        '
        'btnBack
        '
        Me.btnBack.BackColor = System.Drawing.SystemColors.Control
        Me.btnBack.Location = New System.Drawing.Point(233, 243)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(75, 23)
        Me.btnBack.TabIndex = 10
        Me.btnBack.Tag = "Back"
        Me.btnBack.Text = "Back"
        Me.btnBack.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.Location = New System.Drawing.Point(395, 243)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 12
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(121, 121)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.ReadOnly = True
        Me.txtPassword.Size = New System.Drawing.Size(362, 20)
        Me.txtPassword.TabIndex = 4
        Me.txtPassword.Visible = False
        '
        'label5
        '
        Me.label5.AutoSize = True
        Me.label5.Location = New System.Drawing.Point(19, 121)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(77, 13)
        Me.label5.TabIndex = 21
        Me.label5.Text = "SQL Password"
        Me.label5.Visible = False
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(121, 94)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.ReadOnly = True
        Me.txtUser.Size = New System.Drawing.Size(362, 20)
        Me.txtUser.TabIndex = 3
        Me.txtUser.Visible = False
        '
        'label8
        '
        Me.label8.AutoSize = True
        Me.label8.Location = New System.Drawing.Point(19, 94)
        Me.label8.Name = "label8"
        Me.label8.Size = New System.Drawing.Size(84, 13)
        Me.label8.TabIndex = 19
        Me.label8.Text = "SQL User Name"
        Me.label8.Visible = False
        '
        'btnNext
        '
        Me.btnNext.BackColor = System.Drawing.SystemColors.Control
        Me.btnNext.Location = New System.Drawing.Point(314, 243)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(75, 23)
        Me.btnNext.TabIndex = 11
        Me.btnNext.Tag = "Next"
        Me.btnNext.Text = "Next"
        Me.btnNext.UseVisualStyleBackColor = False
        '
        'label3
        '
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(19, 38)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(100, 13)
        Me.label3.TabIndex = 4
        Me.label3.Text = "OLAP Server Name"
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.Panel2.Controls.Add(Me.lblTitle)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(495, 53)
        Me.Panel2.TabIndex = 22
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(13, 4)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(137, 15)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "SQL Server Installation"
        '
        'frmOlap
        '
        Me.AcceptButton = Me.btnNext
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(495, 327)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmOlap"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ZenviRel Setup"
        Me.TopMost = True
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents Panel1 As System.Windows.Forms.Panel
    Private WithEvents btnBack As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents txtPassword As System.Windows.Forms.TextBox
    Private WithEvents label5 As System.Windows.Forms.Label
    Private WithEvents txtUser As System.Windows.Forms.TextBox
    Private WithEvents label8 As System.Windows.Forms.Label
    Private WithEvents btnNext As System.Windows.Forms.Button
    Private WithEvents label3 As System.Windows.Forms.Label
    Private WithEvents Panel2 As System.Windows.Forms.Panel
    Private WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents cmbDatabase As System.Windows.Forms.ComboBox
    Private WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbAuthentication As System.Windows.Forms.ComboBox
    Private WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbServerName As System.Windows.Forms.ComboBox
    Friend WithEvents btnDataPath As System.Windows.Forms.Button
    Private WithEvents txtDataPath As System.Windows.Forms.TextBox
    Private WithEvents lblDataPath As System.Windows.Forms.Label
    Friend WithEvents cmbLanguage As System.Windows.Forms.ComboBox
    Private WithEvents lblLanguage As System.Windows.Forms.Label
    Friend WithEvents btnServerName As System.Windows.Forms.Button
    Friend WithEvents lblWait As System.Windows.Forms.Label
    Private WithEvents btnSkip As System.Windows.Forms.Button
    Private WithEvents btnFinish As System.Windows.Forms.Button
    Friend WithEvents chkFirstInstallation As System.Windows.Forms.CheckBox
    Private WithEvents btnDefault As System.Windows.Forms.Button

End Class
