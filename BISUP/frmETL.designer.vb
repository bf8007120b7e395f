<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmETL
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
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.lblTitle = New System.Windows.Forms.Label
        Me.btnFinish = New System.Windows.Forms.Button
        Me.btnSkip = New System.Windows.Forms.Button
        Me.btnBack = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnNext = New System.Windows.Forms.Button
        Me.txtTKPath = New System.Windows.Forms.TextBox
        Me.label8 = New System.Windows.Forms.Label
        Me.btnTKPath = New System.Windows.Forms.Button
        Me.ofd = New System.Windows.Forms.FolderBrowserDialog
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.Panel2.Controls.Add(Me.lblTitle)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(495, 53)
        Me.Panel2.TabIndex = 23
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.lblTitle.Location = New System.Drawing.Point(13, 4)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(93, 15)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "ETL Installation"
        '
        'btnFinish
        '
        Me.btnFinish.BackColor = System.Drawing.SystemColors.Control
        Me.btnFinish.Location = New System.Drawing.Point(154, 292)
        Me.btnFinish.Name = "btnFinish"
        Me.btnFinish.Size = New System.Drawing.Size(75, 23)
        Me.btnFinish.TabIndex = 42
        Me.btnFinish.Tag = "Back"
        Me.btnFinish.Text = "Finish"
        Me.btnFinish.UseVisualStyleBackColor = False
        Me.btnFinish.Visible = False
        '
        'btnSkip
        '
        Me.btnSkip.BackColor = System.Drawing.SystemColors.Control
        Me.btnSkip.Location = New System.Drawing.Point(73, 292)
        Me.btnSkip.Name = "btnSkip"
        Me.btnSkip.Size = New System.Drawing.Size(75, 23)
        Me.btnSkip.TabIndex = 41
        Me.btnSkip.Tag = "Back"
        Me.btnSkip.Text = "Skip"
        Me.btnSkip.UseVisualStyleBackColor = False
        Me.btnSkip.Visible = False
        '
        'btnBack
        '
        Me.btnBack.BackColor = System.Drawing.SystemColors.Control
        Me.btnBack.Location = New System.Drawing.Point(236, 292)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(75, 23)
        Me.btnBack.TabIndex = 38
        Me.btnBack.Tag = "Back"
        Me.btnBack.Text = "Back"
        Me.btnBack.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.Location = New System.Drawing.Point(398, 292)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 40
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'btnNext
        '
        Me.btnNext.BackColor = System.Drawing.SystemColors.Control
        Me.btnNext.Location = New System.Drawing.Point(317, 292)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(75, 23)
        Me.btnNext.TabIndex = 39
        Me.btnNext.Tag = "Next"
        Me.btnNext.Text = "Next"
        Me.btnNext.UseVisualStyleBackColor = False
        '
        'txtTKPath
        '
        Me.txtTKPath.Location = New System.Drawing.Point(73, 91)
        Me.txtTKPath.Name = "txtTKPath"
        Me.txtTKPath.ReadOnly = True
        Me.txtTKPath.Size = New System.Drawing.Size(319, 20)
        Me.txtTKPath.TabIndex = 43
        '
        'label8
        '
        Me.label8.AutoSize = True
        Me.label8.Location = New System.Drawing.Point(9, 91)
        Me.label8.Name = "label8"
        Me.label8.Size = New System.Drawing.Size(29, 13)
        Me.label8.TabIndex = 44
        Me.label8.Text = "Path"
        '
        'btnTKPath
        '
        Me.btnTKPath.BackColor = System.Drawing.SystemColors.Control
        Me.btnTKPath.Location = New System.Drawing.Point(408, 91)
        Me.btnTKPath.Name = "btnTKPath"
        Me.btnTKPath.Size = New System.Drawing.Size(75, 23)
        Me.btnTKPath.TabIndex = 45
        Me.btnTKPath.Tag = ""
        Me.btnTKPath.Text = "Browse"
        Me.btnTKPath.UseVisualStyleBackColor = False
        '
        'ofd
        '
        Me.ofd.Description = "Please select folder for TK"
        Me.ofd.RootFolder = System.Environment.SpecialFolder.MyComputer
        '
        'frmETL
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(495, 327)
        Me.Controls.Add(Me.btnTKPath)
        Me.Controls.Add(Me.txtTKPath)
        Me.Controls.Add(Me.label8)
        Me.Controls.Add(Me.btnFinish)
        Me.Controls.Add(Me.btnSkip)
        Me.Controls.Add(Me.btnBack)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.Panel2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmETL"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TKSql"
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents Panel2 As System.Windows.Forms.Panel
    Private WithEvents lblTitle As System.Windows.Forms.Label
    Private WithEvents btnFinish As System.Windows.Forms.Button
    Private WithEvents btnSkip As System.Windows.Forms.Button
    Private WithEvents btnBack As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnNext As System.Windows.Forms.Button
    Private WithEvents txtTKPath As System.Windows.Forms.TextBox
    Private WithEvents label8 As System.Windows.Forms.Label
    Private WithEvents btnTKPath As System.Windows.Forms.Button
    Friend WithEvents ofd As System.Windows.Forms.FolderBrowserDialog
End Class
