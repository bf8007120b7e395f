''' <summary>
''' A wizard page reused for two steps, chosen by the index passed to the constructor: step 0 edits
''' the install directory held in gInstall_TDir, and step 1 edits the ETL path held on clsETL. Load
''' fills the text box from those globals. Next validates the text, writes it back and then calls
''' MoveBy(1), while Back calls MoveBy(-1). Closing asks for confirmation unless gCancelStart is
''' set.
''' </summary>
Public Class frmETL
    ''' <summary>
    ''' Selects the step; the parameterless constructor leaves it at 0.
    ''' </summary>
    Private m_ind As Integer = 0
    Private Sub btnTKPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTKPath.Click

        Dim path As String = ""
        If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' The dialog picks a folder, so SelectedPath is the chosen directory.
            path = ofd.SelectedPath
            txtTKPath.Text = path
        End If

    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        ' A blank path blocks moving forward; MoveBy only runs once the path is stored.
        If txtTKPath.Text.Trim = "" Then
            MessageBox.Show("Please, select Path", gTitle)
            Return
        End If

        ' Any index other than 0 or 1 stores nothing but still advances.
        Select Case m_ind
            Case 0
                gInstall_TDir = txtTKPath.Text.Trim
            Case 1
                ' The trimmed text is compared with the untrimmed stored path. When the path
                ' changes and the user confirms, the new value goes to PathChanged and Path keeps
                ' the earlier one. For example, Path "C:\A" with input "C:\B" gives PathChanged
                ' "C:\B" and IsPathChanged True.
                If Not clsETL.Path Is Nothing AndAlso clsETL.Path.Trim <> "" AndAlso txtTKPath.Text.Trim <> clsETL.Path Then
                    If MessageBox.Show("Path was changed. Do tou want to proceed?", gTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.No Then
                        Return
                    End If
                    clsETL.PathChanged = txtTKPath.Text.Trim
                    clsETL.IsPathChanged = True
                Else
                    clsETL.Path = txtTKPath.Text.Trim
                    clsETL.IsPathChanged = False
                End If
        End Select

        MoveBy(1)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        MoveBy(-1)
    End Sub

    Private Sub frmETL_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If gCancelStart Then
            Exit Sub
        End If
        ' Yes runs CancelClick and lets the close proceed, while No keeps the form open.
        If MessageBox.Show(gCancel, gTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            CancelClick()
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub frmETL_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim title As String = ""
        If gcurInd = 0 Then btnBack.Visible = False
        Select Case m_ind
            Case 0
                title = "BI Installation"
                txtTKPath.Text = gInstall_TDir
            Case 1
                title = "ETL Installation"
                ' A new install builds the default from the install directory and gETL_SDir,
                ' joined by a backslash.
                If gIsNewInstall Then
                    txtTKPath.Text = gInstall_TDir & "\" & gETL_SDir
                Else
                    txtTKPath.Text = clsETL.Path
                End If
        End Select
        ' The folder can be browsed only for new installs.
        If gIsNewInstall Then
            btnTKPath.Enabled = True
        Else
            btnTKPath.Enabled = False
        End If

        lblTitle.Text = title
        Me.Text = gTitle
    End Sub

    Private Sub frmETL_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        btnNext.Focus()
    End Sub

    Private Sub btnFinish_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFinish.Click
        Finish(2)
    End Sub

    Private Sub frmETL_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
        ' This shows the button for mode "3" but never hides it.
        If gModeInstallation = "3" Then
            btnFinish.Visible = True
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub New(ByVal ind As Integer)
        InitializeComponent()
        m_ind = ind
    End Sub
End Class
