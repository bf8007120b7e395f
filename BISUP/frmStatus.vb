''' <summary>
''' The page before frmInstallation: lists what the run will install (and in mode 2 remove) from
''' the plan and the settings the earlier pages stored. Next starts the installation page.
''' </summary>
Public Class frmStatus
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        MoveBy(1)
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        MoveBy(-1)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub frmStatus_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If gCancelStart Then
            Exit Sub
        End If
        If MessageBox.Show(gCancel, gTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            CancelClick()
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub frmStatus_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If gcurInd = 0 Then btnBack.Visible = False
        Me.Text = gTitle
    End Sub

    Private Sub frmStatus_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        btnNext.Focus()
    End Sub

    ''' <summary>
    ''' The list is rebuilt each time the page is shown, because the pages before it may have
    ''' changed the plan (Skip) or the settings.
    ''' </summary>
    Private Sub frmStatus_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
        If Not Me.Visible Then Exit Sub
        lstStatus.Items.Clear()
        If gModeInstallation = "2" Then
            AddPlan("Install", gInstallPlan)
            AddPlan("Remove", gRemovePlan)
        Else
            AddPlan(gModeInstallationTitle, gInstallPlan)
        End If
    End Sub

    Private Sub AddPlan(ByVal sTitle As String, ByVal sPlan As String)
        lstStatus.Items.Add(sTitle & ":")
        For i As Integer = 0 To 5
            If sPlan.Substring(i, 1) = "1" Then
                lstStatus.Items.Add("    " & ComponentText(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Plan positions 0 to 3 are the lstSQL entries, 4 the ETL files and 5 the web site.
    ''' </summary>
    Private Function ComponentText(ByVal i As Integer) As String
        Select Case i
            Case 0 To 3
                Dim sql As cDatabase = lstSQL(i)
                Return sql.Title & " " & sql.Database & " (" & sql.ServerName & ")"
            Case 4
                Return "ETL " & clsETL.Path
            Case Else
                If clsIIS.ModeIIS = 1 Then
                    Return "Web Site " & clsIIS.NameSiteWS & " " & clsIIS.WS_Path
                End If
                Return "Virtual Directory " & clsIIS.NameSiteWS & "/" & clsIIS.NameSiteVD & " " & clsIIS.VD_Path
        End Select
    End Function
End Class
