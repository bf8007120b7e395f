''' <summary>
''' Reads the command-line arguments at load and stores the results in globals: the installation
''' mode, the window title, a plan, the install folder, version details and a dealer code. When the
''' form is shown, it sets its caption and starts tmr1. The first tick then calls Main with the
''' progress bar, shows the first entry of lstForms and hides this form, so Main runs only after the
''' form is on screen.
''' </summary>
Public Class frmMain
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim arg As String() = Environment.GetCommandLineArgs
        ' arg(0) is the program path, so a length of 1 means no arguments were given.
        If arg.Length = 1 Then
            gModeInstallation = "3"
        Else
            gModeInstallation = arg(1)
        End If
        gIsNewInstall = False

        If gModeInstallation = "1" Then
            gIsNewInstall = True
            gTitle = gSubTitle & " First Installation"
        ElseIf gModeInstallation = "2" Then
            gTitle = gSubTitle & " Modify"
        ElseIf gModeInstallation = "3" Then
            gTitle = gSubTitle & " Upgrade"
        ElseIf gModeInstallation = "4" Then
            gTitle = gSubTitle & " Remove"
        ElseIf gModeInstallation = "5" Then
            gTitle = gSubTitle & " Backup"
        Else
            gModeInstallation = "3" 'By default we assume this is the upgrade not first installation
            gTitle = gSubTitle & " Upgrade"
        End If
        gModeInstallationTitle = gTitle
        gTitle = gTitle & " " & gVer

        ' In mode "2" the third argument goes to gModifyPlan, otherwise to gInstallPlan.
        If arg.Length >= 3 Then
            If gModeInstallation = "2" Then
                gModifyPlan = arg(2)
            Else
                gInstallPlan = arg(2)
            End If
        End If

        If arg.Length >= 4 Then
            gInstallDir = arg(3)
            If gInstallDir.EndsWith("\") = False Then
                gInstallDir &= "\"
            End If
        End If

        If arg.Length >= 5 Then
            gTKSqlVer = arg(4)
            gTitle = arg(4)
            gTitle &= " (" & gVer & ")"
            ' Split on spaces, the second word becomes gTKVer, e.g. "X 7" gives "7".
            Dim s() As String = gTKSqlVer.Split(" "c)
            If s.Length > 1 Then gTKVer = s(1)
            If s.Length > 2 Then gTKUpd_date = clsCopy.Date2Str(s(2))
        End If

        If arg.Length >= 6 Then
            gCodeDealer = arg(5)
            ' For a first installation only, a code with three or more dash-separated parts keeps
            ' the first and third, e.g. "A-B-C" becomes "AC".
            If gModeInstallation = "1" Then
                Dim s() As String = gCodeDealer.Split("-"c)
                If s.Length > 2 Then
                    gCodeDealer = s(0) & s(2)
                End If
            End If
        End If

    End Sub

    Private Sub frmMain_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Me.Text = gTitle
        tmr1.Start()
    End Sub

    Private Sub tmr1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmr1.Tick
        ' Stopping the timer first makes this handler run once.
        tmr1.Stop()
        Main(pbLoad)
        lstForms(0).Show()
        Me.Visible = False
    End Sub
End Class
