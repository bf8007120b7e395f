' Edits one web-server deployment entry in a setup wizard by loading the shared settings object
' clsIIS into the form's controls and writing the controls back to it. The user picks a mode by
' index: 0 is a virtual directory in an existing site, 1 is a whole web site, and 2 is a virtual
' directory in a new site. The mode, the new/existing-install radio buttons and the anonymous-user
' choice decide which controls are visible or editable, through cmbModeIIS_Changed, InstallEnable
' and IUSR_Checked. SaveIIS flags a change, runs testIIS when needed, then copies every control
' into clsIIS. btnNew clones the last entry of lstIIS and inserts another frmIIS into lstForms
' after the current step.
Imports MachineUsers
Public Class frmIIS

    ''' <summary>
    ''' Both radio buttons share this handler. A radio pair raises CheckedChanged on the button
    ''' turning on and on the one turning off, so this runs twice per switch; that is harmless
    ''' because IUSR_Checked only reads the final state.
    ''' </summary>
    Private Sub rdbIUSR_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdbUser.CheckedChanged, rdbIUSR.CheckedChanged
        IUSR_Checked()
    End Sub

    ''' <summary>
    ''' With the built-in anonymous account (rdbIUSR), the name and password boxes are locked and
    ''' the user picker is disabled; rdbUser unlocks all three. testIIS requires the name and
    ''' password only in the rdbUser case.
    ''' </summary>
    Private Sub IUSR_Checked()
        If rdbIUSR.Checked Then
            txtUser.ReadOnly = True
            txtPassword.ReadOnly = True
            btnGetUser.Enabled = False
        Else
            txtUser.ReadOnly = False
            txtPassword.ReadOnly = False
            btnGetUser.Enabled = True
        End If
    End Sub

    Private Sub chkAppPool_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAppPool.CheckedChanged
        AppPool_Checked()
    End Sub

    ''' <summary>
    ''' The pool name can be typed only while the pool option is checked, which is also the only
    ''' case in which testIIS requires it.
    ''' </summary>
    Private Sub AppPool_Checked()
        If chkAppPool.Checked Then
            txtNamePool.ReadOnly = False
        Else
            txtNamePool.ReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' Moves on only when SaveIIS succeeds. A False result means a validation message has already
    ''' been shown, so the form stays put.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        Dim blnDone As Boolean
        blnDone = SaveIIS()
        If Not blnDone Then
            Exit Sub
        End If
        MoveBy(1)
    End Sub

    ''' <summary>
    ''' Returns False only when testIIS fails. Otherwise it stores every control into clsIIS and
    ''' returns True.
    ''' </summary>
    Private Function SaveIIS() As Boolean

        ' On a rerun over an existing setup, any control that differs from its stored value sets
        ' the shared flag gaChange(0) to "1". This method never clears the flag, so once one
        ' difference is seen, later saves also validate.
        If Not gIsNewInstall Then
            If (clsIIS.ModeIIS <> cmbModeIIS.SelectedIndex) OrElse _
            (clsIIS.isDefaultUser <> rdbIUSR.Checked) OrElse _
            (clsIIS.AnonymousUserName <> txtUser.Text) OrElse _
            (clsIIS.AnonymousUserPass <> txtPassword.Text) OrElse _
            (clsIIS.ApplicationPoolName <> txtNamePool.Text) OrElse _
            (clsIIS.IPAddress <> txtIP.Text) OrElse _
            (clsIIS.isApplicationPool <> chkAppPool.Checked) OrElse _
            (clsIIS.NameSiteWS <> txt_WS_Name.Text) OrElse _
            (clsIIS.NameSiteVD <> txt_VD_Name.Text) OrElse _
            (clsIIS.VD_Path <> txt_VD_Path.Text) OrElse _
            (clsIIS.WS_Path <> txt_WS_Path.Text) OrElse _
            (clsIIS.Port <> txtPort.Text) OrElse _
            (clsIIS.IsNewInstallation <> rdbNewInstall.Checked) Then
                gaChange(0) = "1"
            End If
        End If
        ' Validation runs for a new install or once a change is flagged. An unchanged existing
        ' configuration is written back without checks.
        If gaChange(0) = "1" Or gIsNewInstall Then
            If Not testIIS() Then
                Return False
            End If
        End If
        ' The copy must come after testIIS, because testIIS may rewrite txtPort (blank becomes
        ' "80") and fill the site and directory name boxes from the combo boxes.
        clsIIS.ModeIIS = cmbModeIIS.SelectedIndex
        clsIIS.isDefaultUser = rdbIUSR.Checked
        clsIIS.AnonymousUserName = txtUser.Text
        clsIIS.AnonymousUserPass = txtPassword.Text
        clsIIS.ApplicationPoolName = txtNamePool.Text
        clsIIS.IPAddress = txtIP.Text
        clsIIS.isApplicationPool = chkAppPool.Checked
        clsIIS.NameSiteWS = txt_WS_Name.Text
        clsIIS.NameSiteVD = txt_VD_Name.Text
        clsIIS.VD_Path = txt_VD_Path.Text
        clsIIS.WS_Path = txt_WS_Path.Text
        clsIIS.Port = txtPort.Text
        clsIIS.IsNewInstallation = rdbNewInstall.Checked

        ' For an existing installation the names come from the drop-downs and override the text
        ' just copied. cmbVirDir's text is taken even in mode 1, where that combo is hidden.
        If rdbOldInstall.Checked Then
            clsIIS.NameSiteWS = cmbWebSite.Text
            clsIIS.NameSiteVD = cmbVirDir.Text
        End If
        Return True
    End Function
    ''' <summary>
    ''' Stops at the first failed rule, shows its message and returns False. Rules run in this
    ''' order: port, names for the mode, pool name, then custom-user credentials. The mode numbers
    ''' follow the item order built by getModeIISList.
    ''' </summary>
    Private Function testIIS() As Boolean
        Dim strMand As String = " is mandatory field"
        Dim strNotNum As String = " should be numeric"
        Dim ModeInt As Integer
        Dim intPort As Integer
        Dim nameWS As String

        ' Validation
        ModeInt = cmbModeIIS.SelectedIndex
        ' The port is checked only in modes 1 and 2, where the IP and port boxes are shown. A
        ' blank port becomes "80" and stays visible in the box. "8080" passes; "80a", or a number
        ' beyond the Integer range, fails TryParse.
        If ModeInt = 1 Or ModeInt = 2 Then
            If txtPort.Text = "" Then
                txtPort.Text = "80"
            End If
            If Not Integer.TryParse(txtPort.Text, intPort) Then
                MessageBox.Show("TCP Port " + strNotNum)
                Return False
            End If
        End If

        ' For an existing installation the selected combo entries are copied into the hidden name
        ' boxes, so the mode checks below see them.
        If rdbOldInstall.Checked Then
            If ModeInt = 1 Then
                txt_WS_Name.Text = cmbWebSite.Text
            End If
            If ModeInt = 0 Then
                txt_VD_Name.Text = cmbVirDir.Text
            End If
        End If

        ' Mode 0 always takes the site name from cmbWebSite, for both new and existing installs,
        ' so an empty site combo fails the next check.
        If ModeInt = 0 Then
            txt_WS_Name.Text = cmbWebSite.Text
        End If
        Select Case ModeInt
            Case 1
                If txt_WS_Name.Text.Trim = "" Then
                    MessageBox.Show("Web Site Name " + strMand)
                    Return False
                End If
            Case 0
                If txt_WS_Name.Text.Trim = "" Then
                    MessageBox.Show("Web Site Name " + strMand)
                    Return False
                End If
                If txt_VD_Name.Text.Trim = "" Then
                    MessageBox.Show("Virtual Directory Name " + strMand)
                    Return False
                End If
            Case 2
                ' nameWS is trimmed, so "  Site " is both required and checked for duplicates as
                ' "Site".
                nameWS = txt_WS_Name.Text.Trim
                If txt_VD_Name.Text.Trim = "" Then
                    MessageBox.Show("Virtual Directory Name " + strMand)
                    Return False
                End If
                If nameWS = "" Then
                    MessageBox.Show("Web Site Name " + strMand)
                    Return False
                End If
                ' A new site's name must not already exist. Names are compared ignoring case, as
                ' the server does, so "ibrowse" is refused when "IBrowse" exists.
                If clsIIS.WebSites().Exists(Function(s) s.ToLower = nameWS.ToLower) Then
                    MessageBox.Show("Web Site " + nameWS + " is quite exist ")
                    Return False
                End If
        End Select
        If chkAppPool.Checked Then
            If txtNamePool.Text = "" Then
                MessageBox.Show("Application Name " + strMand)
                Return False
            End If
        End If
        ' Custom credentials are required only when the built-in anonymous account is not chosen.
        ' A name or password of only spaces passes, because these boxes are not trimmed.
        If Not rdbIUSR.Checked Then
            If txtUser.Text = "" Then
                MessageBox.Show("User Name " + strMand)
                Return False
            End If
            If txtPassword.Text = "" Then
                MessageBox.Show("Password " + strMand)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Closing goes through FormClosing, which asks for confirmation unless gCancelStart is set.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs on every close, including the title-bar button. Yes calls CancelClick and lets the
    ''' close go ahead; No sets e.Cancel so the form stays open. If gCancelStart is already set, the
    ''' form closes without asking.
    ''' </summary>
    Private Sub frmIIS_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If Not gCancelStart Then
            If MessageBox.Show(gCancel, gTitle, _
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                CancelClick()

            Else
                e.Cancel = True
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds the site list, then restores a stored entry (rerun) or fills defaults from install
    ''' globals (new install). The install radio buttons are set before cmbModeIIS.SelectedIndex,
    ''' because their handler rebinds the mode list.
    ''' </summary>
    Private Sub frmIIS_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim lst, lstV As List(Of String)
        Dim c As Integer
        Dim objIIS As iIIS

        ' The first wizard step has no step before it, so Back is hidden.
        If gcurInd = 0 Then
            btnBack.Visible = False

        End If

        lst = clsIIS.WebSites()
        ' The list is bound only when it has items, so with no sites the combo stays empty.
        If Not lst Is Nothing AndAlso lst.Count > 0 Then
            cmbWebSite.DataSource = lst
        End If
        If Not gIsNewInstall Then
            objIIS = clsIIS
            If objIIS.IsNewInstallation Then
                rdbNewInstall.Checked = True
            Else
                rdbOldInstall.Checked = True
            End If
            cmbModeIIS.SelectedIndex = objIIS.ModeIIS
            ' Called directly so the layout matches the restored mode, even when setting
            ' SelectedIndex raised no change event because the index was already equal.
            cmbModeIIS_Changed()
            txtUser.Text = objIIS.AnonymousUserName
            txtPassword.Text = objIIS.AnonymousUserPass
            ' An empty stored pool name, IP or port leaves the box's existing text in place.
            If objIIS.ApplicationPoolName <> "" Then
                txtNamePool.Text = objIIS.ApplicationPoolName
            End If
            If objIIS.IPAddress <> "" Then
                txtIP.Text = objIIS.IPAddress
            End If
            chkAppPool.Checked = objIIS.isApplicationPool
            txt_VD_Name.Text = objIIS.NameSiteVD
            txt_VD_Path.Text = objIIS.VD_Path
            txt_WS_Name.Text = objIIS.NameSiteWS
            txt_WS_Path.Text = objIIS.WS_Path

            If clsIIS.Port <> "" Then
                txtPort.Text = objIIS.Port
            End If

            If objIIS.isDefaultUser Then
                rdbIUSR.Checked = True
            Else
                rdbUser.Checked = True
            End If

            ' IndexOf is case-sensitive and returns -1 when the stored site name is missing from
            ' the list, which leaves the combo with no selection.
            If clsIIS.ModeIIS = 1 Then
                If Not objIIS.IsNewInstallation Then
                    c = lst.IndexOf(objIIS.NameSiteWS)
                    cmbWebSite.SelectedIndex = c
                End If
            End If
            If clsIIS.ModeIIS = 0 Then

                ' In mode 0 the site is always selected. Its virtual directories are loaded only
                ' for an existing installation that has a valid site selection.
                c = lst.IndexOf(objIIS.NameSiteWS)
                cmbWebSite.SelectedIndex = c
                If Not objIIS.IsNewInstallation Then

                    If cmbWebSite.SelectedIndex >= 0 Then
                        lstV = objIIS.VirDirs(cmbWebSite.Text)
                        c = lstV.IndexOf(objIIS.NameSiteVD)
                        ' DataSource is bound before SelectedIndex is set, because binding changes
                        ' the selection. c was computed from this same list.
                        cmbVirDir.DataSource = lstV
                        cmbVirDir.SelectedIndex = c
                    End If

                End If

            End If

            ' On a rerun, the choice between a new and an existing installation can no longer be
            ' changed.
            rdbNewInstall.Enabled = False
            rdbOldInstall.Enabled = False
            objIIS = Nothing
        Else
            ' Windows XP is detected by " XP " inside the uppercased OS name; on XP the pool
            ' option is switched off and locked.
            If My.Computer.Info.OSFullName.ToUpper.IndexOf(" XP ") >= 0 Then
                chkAppPool.Checked = False
                chkAppPool.Enabled = False
            End If

            cmbModeIIS.SelectedIndex = 0
            ' Defaults: both names and the pool come from gCyrefen_WebName. Both paths join
            ' gInstall_TDir and gCyrefen_SDir with a backslash, so "C:\App" and "Web" give
            ' "C:\App\Web".
            txt_VD_Name.Text = gCyrefen_WebName
            txt_VD_Path.Text = gInstall_TDir & "\" & gCyrefen_SDir
            txt_WS_Name.Text = gCyrefen_WebName
            txt_WS_Path.Text = gInstall_TDir & "\" & gCyrefen_SDir
            txtNamePool.Text = gCyrefen_WebName
        End If
        Me.Text = gTitle

        ' Runs after both branches, so on IIS 7 the pool option is forced on and locked, whatever
        ' was restored or set for XP.
        If gIsIIS7 Then
            chkAppPool.Checked = True
            chkAppPool.Enabled = False
        End If

    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click

        MoveBy(-1)
    End Sub

    ''' <summary>
    ''' Puts focus on Next once the form is shown, so Enter advances.
    ''' </summary>
    Private Sub frmIIS_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        btnNext.Focus()
    End Sub

    Private Sub btnSkip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSkip.Click
        Skip(0)
    End Sub

    ''' <summary>
    ''' The user name is replaced only when the SelectUser dialog reports finishSuccess. The
    ''' password box is left as it is.
    ''' </summary>
    Private Sub btnGetUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetUser.Click
        Dim sUser As New SelectUser
        sUser.GetUser()
        If sUser.finishSuccess Then
            txtUser.Text = sUser.User
        End If
    End Sub

    Private Sub cmbModeIIS_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbModeIIS.SelectedValueChanged
        cmbModeIIS_Changed()
    End Sub

    ''' <summary>
    ''' Mode 1 shows IP and port plus either the site name box (new) or the site combo (existing).
    ''' Mode 0 hides IP and port and shows the site combo plus either the directory name box (new)
    ''' or the directory combo (existing). Mode 2 shows every name and path box and the folder
    ''' button, with only the site path editable. Index -1 changes nothing.
    ''' </summary>
    Private Sub cmbModeIIS_Changed()
        Dim ModeInt As Integer

        ModeInt = cmbModeIIS.SelectedIndex
        Select Case ModeInt
            Case 1
                lbl_VD_Name.Visible = False
                lbl_VD_Path.Visible = False
                txt_VD_Name.Visible = False
                txt_VD_Path.Visible = False

                txtIP.Visible = True
                txtPort.Visible = True
                lblIP.Visible = True
                lblPort.Visible = True
                lblVirDir.Visible = False
                cmbVirDir.Visible = False

                If rdbNewInstall.Checked Then
                    lbl_WS_Name.Visible = True
                    lbl_WS_Path.Visible = True
                    txt_WS_Name.Visible = True
                    txt_WS_Path.Visible = True
                    txt_WS_Path.Enabled = False
                    btn_WS_Path.Visible = False
                    lblWebSite.Visible = False
                    cmbWebSite.Visible = False
                Else
                    lbl_WS_Name.Visible = False
                    lbl_WS_Path.Visible = True
                    txt_WS_Name.Visible = False
                    txt_WS_Path.Visible = True
                    txt_WS_Path.Enabled = False
                    btn_WS_Path.Visible = False

                    lblWebSite.Visible = True
                    cmbWebSite.Visible = True

                End If
            Case 0
                lblWebSite.Visible = True
                cmbWebSite.Visible = True

                lbl_WS_Name.Visible = False
                lbl_WS_Path.Visible = False
                txt_WS_Name.Visible = False
                txt_WS_Path.Visible = False
                txt_WS_Path.Enabled = False
                btn_WS_Path.Visible = False
                txt_VD_Path.Enabled = False

                txtIP.Visible = False
                txtPort.Visible = False
                lblIP.Visible = False
                lblPort.Visible = False

                If rdbNewInstall.Checked Then
                    lbl_VD_Name.Visible = True
                    lbl_VD_Path.Visible = True
                    txt_VD_Name.Visible = True
                    txt_VD_Path.Visible = True
                    lblVirDir.Visible = False
                    cmbVirDir.Visible = False
                Else
                    lbl_VD_Name.Visible = False
                    lbl_VD_Path.Visible = True
                    txt_VD_Name.Visible = False
                    txt_VD_Path.Visible = True
                    lblVirDir.Visible = True
                    cmbVirDir.Visible = True

                End If
            Case 2
                lblWebSite.Visible = False
                cmbWebSite.Visible = False

                lbl_WS_Name.Visible = True
                lbl_WS_Path.Visible = True
                txt_WS_Name.Visible = True
                txt_WS_Path.Visible = True
                txt_WS_Path.Enabled = True
                btn_WS_Path.Visible = True

                lbl_VD_Name.Visible = True
                lbl_VD_Path.Visible = True
                txt_VD_Name.Visible = True
                txt_VD_Path.Visible = True
                txt_VD_Path.Enabled = False

                txtIP.Visible = True
                txtPort.Visible = True
                lblIP.Visible = True
                lblPort.Visible = True
                lblVirDir.Visible = False
                cmbVirDir.Visible = False

        End Select
    End Sub

    ''' <summary>
    ''' A chosen folder sets both paths, because in mode 2 the directory path box is disabled and
    ''' follows the site path.
    ''' </summary>
    Private Sub btn_WS_Path_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_WS_Path.Click
        Dim objFolder As New FolderBrowserDialog
        Dim strPath As String = ""
        objFolder.Description = "Please select folder for Web Site"
        objFolder.ShowNewFolderButton = False
        objFolder.RootFolder = Environment.SpecialFolder.MyComputer
        If objFolder.ShowDialog = DialogResult.OK Then
            strPath = objFolder.SelectedPath
            txt_WS_Path.Text = strPath
            txt_VD_Path.Text = strPath
        End If
    End Sub

    ''' <summary>
    ''' Both radio buttons share this handler, so a switch between them runs it for each button.
    ''' </summary>
    Private Sub rdbNewInstall_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdbNewInstall.CheckedChanged, rdbOldInstall.CheckedChanged
        rdbNewInstallChanged()
    End Sub

    Private Sub rdbNewInstallChanged()
        ' Rebinding swaps in a mode list whose captions depend on the install kind, so the mode
        ' selection has to be set after these radio buttons change.
        cmbModeIIS.DataSource = getModeIISList()
        If rdbOldInstall.Checked Then
            InstallEnable(False)
        Else
            InstallEnable(True)
        End If
    End Sub
    ''' <summary>
    ''' For an existing install, the network, pool and user options are locked. The credential boxes
    ''' are switched only while rdbUser is checked.
    ''' </summary>
    Private Sub InstallEnable(ByVal IsEnable As Boolean)
        txtPort.Enabled = IsEnable
        txtIP.Enabled = IsEnable
        txtNamePool.Enabled = IsEnable
        chkAppPool.Enabled = IsEnable
        rdbIUSR.Enabled = IsEnable
        rdbUser.Enabled = IsEnable

        If rdbUser.Checked Then
            txtUser.Enabled = IsEnable
            txtPassword.Enabled = IsEnable
        End If

    End Sub
    ''' <summary>
    ''' Item order fixes the mode numbers used throughout: 0 is a virtual directory, 1 is WebSite,
    ''' and 2 exists only for new installs.
    ''' </summary>
    Private Function getModeIISList() As List(Of String)
        Dim lst As New List(Of String)
        If rdbNewInstall.Checked Then
            lst.Add("Virtual Directory in existing Web Site")
        Else
            lst.Add("Virtual Directory")
        End If
        lst.Add("WebSite")
        If rdbNewInstall.Checked Then
            lst.Add("Virtual Directory in new Web Site")
        End If
        Return lst
    End Function

    ''' <summary>
    ''' New installs only: loads the selected site's virtual directories and preselects the first
    ''' one whose name starts with "ibrowse". If none matches, the selection index is -1.
    ''' </summary>
    Private Sub cmbWebSite_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbWebSite.SelectedIndexChanged
        Dim lst As List(Of String)
        Dim indVS As Integer

        If gIsNewInstall AndAlso cmbWebSite.Text <> "" Then
            lst = clsIIS.VirDirs(cmbWebSite.Text)
            indVS = getIndexOf(lst, "ibrowse")
            cmbVirDir.DataSource = lst
            cmbVirDir.SelectedIndex = indVS
        End If

    End Sub
    ''' <summary>
    ''' Returns the first index whose lowercased text starts with the lowercased opt. For
    ''' {"Default", "IBrowseApp"} and "ibrowse" the result is 1; an empty list gives -1.
    ''' </summary>
    Private Function getIndexOf(ByVal lst As List(Of String), ByVal opt As String) As Integer
        Dim ind As Integer = -1
        For i As Integer = 0 To lst.Count - 1
            If lst(i).ToLower.StartsWith(opt.ToLower) Then
                ind = i
                Exit For
            End If
        Next
        Return ind

    End Function

    ''' <summary>
    ''' Position of this form's entry in lstIIS; 0 also marks the first IIS form for the Finish
    ''' button. The parameterless constructor uses 0.
    ''' </summary>
    Dim m_indIIS As Integer
    Public Sub New()

        MyBase.New()
        m_indIIS = 0
        InitializeComponent()
    End Sub

    Public Sub New(ByVal indIIS As Integer)
        MyBase.New()
        m_indIIS = 0
        m_indIIS = indIIS
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Saves this form first and stops if validation fails. The count in the prompt is taken before
    ''' anything is added.
    ''' </summary>
    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNew.Click

        If Not SaveIIS() Then
            Exit Sub
        End If

        If MessageBox.Show("You are planning to create " + lstIIS.Count.ToString + " Web Site(s). " + vbNewLine + _
            "Do you want to create an additional Web Site", gTitle, MessageBoxButtons.YesNo, _
                          MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
            Dim newIIS As iIIS
            Dim indN, ind As Integer
            ' The new entry's class follows gIsIIS7: cIIS7 for IIS 7, cIIS otherwise.
            If gIsIIS7 Then
                newIIS = New cIIS7
            Else
                newIIS = New cIIS
            End If

            ' Settings are copied from the last entry in lstIIS, which need not be the one this
            ' form edits, so lstIIS must hold at least one entry. The user name, password and pool
            ' name are not copied, and the clone is always a new installation.
            ind = lstIIS.Count
            indN = gcurInd + 1
            With lstIIS.Item(ind - 1)
                newIIS.IPAddress = .IPAddress
                newIIS.isApplicationPool = .isApplicationPool
                newIIS.isDefaultUser = .isDefaultUser
                newIIS.IsNewInstallation = True
                newIIS.ModeIIS = .ModeIIS
                newIIS.NameSiteVD = .NameSiteVD
                newIIS.NameSiteWS = .NameSiteWS
                newIIS.Path = .Path
                newIIS.Port = .Port
                newIIS.VD_Path = .VD_Path
                newIIS.WS_Path = .WS_Path
            End With
            lstIIS.Add(newIIS)
            ' The new step is inserted right after the current wizard position. ind is the old
            ' count, which is exactly the index of newIIS just added to lstIIS, so the new form edits
            ' that entry.
            lstForms.Insert(indN, New frmIIS(ind))
            ' gStartIndStatus grows by one for each added step.
            gStartIndStatus = gStartIndStatus + 1

            ' PerformClick runs btnNext_Click, which saves this form again and calls MoveBy(1), so
            ' the step now at gcurInd + 1 is the inserted form.
            btnNext.PerformClick()

        End If

    End Sub

    ''' <summary>
    ''' Finish appears only on the first IIS form when gModeInstallation is "3". This handler never
    ''' hides it again.
    ''' </summary>
    Private Sub frmIIS_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If m_indIIS = 0 Then
            If gModeInstallation = "3" Then
                btnFinish.Visible = True

            End If
        End If
    End Sub

    Private Sub btnFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFinish.Click
        Finish(0)
    End Sub

    ''' <summary>
    ''' Mirrors btn_WS_Path_Click: a chosen folder sets both the directory path and the site path.
    ''' </summary>
    Private Sub btn_VD_Path_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_VD_Path.Click
        Dim objFolder As New FolderBrowserDialog
        Dim strPath As String = ""
        objFolder.Description = "Please select folder for Virtual Directory"
        objFolder.ShowNewFolderButton = False
        objFolder.RootFolder = Environment.SpecialFolder.MyComputer
        If objFolder.ShowDialog = DialogResult.OK Then
            strPath = objFolder.SelectedPath
            txt_VD_Path.Text = strPath
            txt_WS_Path.Text = strPath
        End If
    End Sub
End Class
