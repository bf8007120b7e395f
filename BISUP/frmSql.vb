''' <summary>
''' Wizard page that edits one SQL Server connection entry, picked from lstSQL by the index passed
''' to the constructor. Load copies that entry's server, authentication, credentials, database and
''' data path into the controls, then adjusts which controls show based on gModeInstallation and
''' gaInstallPlan. The server list and the database list are fetched only on demand; the database
''' list is refetched only after the server, authentication or credentials change. Next validates
''' the input, writes it back into the shared entry, connects, checks that the database exists and
''' that the server version is at least 9, and then advances the wizard through cCom.MoveBy.
''' </summary>
Public Class frmSql
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Set by any edit to server, authentication, user or password. cmbDatabaseClick reconnects and
    ''' relists databases only while it is True.
    ''' </summary>
    Private _isServerNameChanged As Boolean = False
    Private txtSqlParam As String
    ''' <summary>
    ''' Index into lstSQL and gaInstallPlan. It stays 0 when the parameterless constructor is used.
    ''' </summary>
    Private m_ind As Integer = 0
    ''' <summary>
    ''' Shared entry from lstSQL. Next and Default write into it directly, so the changes outlive
    ''' this form.
    ''' </summary>
    Private clsSQL As cSQL

    Private Sub cmbAuthentication_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbAuthentication.SelectedIndexChanged
        cmbAuthenticationSelectedIndexChanged()
    End Sub
    ''' <summary>
    ''' Any authentication switch clears the credentials. Index 1 (Windows) also locks them empty,
    ''' and index 0 leaves them editable. Clearing the text boxes raises their TextChanged handlers,
    ''' which set the same flag.
    ''' </summary>
    Private Sub cmbAuthenticationSelectedIndexChanged()
        txtUser.Text = ""
        txtPassword.Text = ""
        txtSqlParam = ""
        If cmbAuthentication.SelectedIndex = 1 Then
            txtUser.Text = ""
            txtPassword.Text = ""
            txtUser.ReadOnly = True
            txtPassword.ReadOnly = True
        Else
            txtUser.ReadOnly = False
            txtPassword.ReadOnly = False
        End If
        _isServerNameChanged = True
    End Sub

    ''' <summary>
    ''' When gCancelStart is True the form closes without asking. Otherwise Yes runs the wizard
    ''' cancel, and No sets e.Cancel so the form stays open.
    ''' </summary>
    Private Sub frmSql_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If gCancelStart = False Then
            If MessageBox.Show(gCancel, gTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                cCom.CancelClick()
            Else
                e.Cancel = True
            End If
        End If

    End Sub

    Private Sub frmSql_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim title As String
        Dim isEn As Boolean

        cmbAuthentication.SelectedIndex = 1  'default is Windows 
        cmbLanguage.SelectedIndex = 0 'default Language='ENGLISH'
        ' The back button is hidden when the wizard is on its first page.
        If gcurInd = 0 Then
            btnBack.Visible = False
        End If

        title = ""
        isEn = False
        lblLanguage.Visible = False : cmbLanguage.Visible = False

        ' The stored entry overrides the defaults set just above.
        clsSQL = lstSQL(m_ind)
        title = clsSQL.Title
        lblTitle.Text = title
        If gInstallPlan.Substring(1, 1) = "1" Then

        End If

        If gIsNewInstall Then
        End If
        If (Not gIsNewInstall) Or isEn Then
        End If
        cmbServerName.Text = clsSQL.ServerName
        ' A stored authentication value that fails conversion or is out of range raises an
        ' exception here, which falls back to Windows (1).
        Try
            cmbAuthentication.SelectedIndex = clsSQL.Authentication
        Catch ex As Exception
            cmbAuthentication.SelectedIndex = 1
        End Try
        txtUser.Text = clsSQL.UserName
        txtPassword.Text = clsSQL.Password
        cmbDatabase.Text = clsSQL.Database

        txtDataPath.Text = clsSQL.DataPath

        If gModeInstallation = "1" Or gModeInstallation = "2" Then
        End If
        Me.Text = gTitle
        ' Mode "3" locks the data-path controls. In modes "1" and "2", pages 1 and 2 start with
        ' first installation checked when their plan entry is set.
        If gModeInstallation = "3" Then
            chkFirstInstallation.Visible = False
            txtDataPath.Enabled = False
            btnDataPath.Enabled = False
            btnDefault.Enabled = False
        Else
            If gModeInstallation = "1" Or gModeInstallation = "2" Then
                If m_ind > 0 And gaInstallPlan(m_ind) Then
                    chkFirstInstallation.Checked = True
                End If
            End If
        End If
        ' Page 0 never shows the data-path and first-install controls. Pages 1 and 2 hide them
        ' when their plan entry is False.
        If m_ind = 0 Then
            chkFirstInstallation.Visible = False
            lblDataPath.Visible = False
            txtDataPath.Visible = False
            btnDataPath.Visible = False
            btnDefault.Visible = False
        ElseIf (m_ind = 1 And gaInstallPlan(1) = False) Or _
                (m_ind = 2 And gaInstallPlan(2) = False) Then
            chkFirstInstallation.Visible = False
            lblDataPath.Visible = False
            txtDataPath.Visible = False
            btnDataPath.Visible = False
            btnDefault.Visible = False
        End If
        ' In mode "1" a planned page 1 or 2 targets this computer with a fixed database name. The
        ' data path becomes the parent folder of clsETL.Path; for example, C:\A\B yields C:\A.
        If (m_ind = 1 And gaInstallPlan(1)) Or (m_ind = 2 And gaInstallPlan(2)) Then
            If gModeInstallation = "1" Then
                cmbServerName.Text = My.Computer.Name
                cmbServerName.Enabled = True
                If m_ind = 1 Then
                    cmbDatabase.Text = gDWH_DBName
                ElseIf m_ind = 2 Then
                    cmbDatabase.Text = gCyrefen_DBName
                End If
                cmbDatabase.Enabled = False
                txtDataPath.Text = System.IO.Directory.GetParent(clsETL.Path).FullName
            End If
        End If

    End Sub

    Private Sub cmbDatabase_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDatabase.Click
        ' With first installation checked, clicking the database box lists nothing.
        If Not chkFirstInstallation.Checked Then
            cmbDatabaseClick()
        End If
    End Sub

    ''' <summary>
    ''' Validates in the same order as testSQL, but without the database check. Index 0 means SQL
    ''' authentication, which needs a user name.
    ''' </summary>
    Private Sub cmbDatabaseClick()
        Dim isWinAuth As Boolean
        Dim dt As DataTable = Nothing
        Dim srv As String, errConnect As String, err As String

        isWinAuth = True
        If cmbServerName.Text.Trim = "" Then
            System.Windows.Forms.MessageBox.Show("Choose Server Name")
            Exit Sub
        End If
        srv = cmbServerName.Text
        If cmbAuthentication.SelectedIndex = 0 Then
            isWinAuth = False
            If txtUser.Text.Trim = "" Then
                System.Windows.Forms.MessageBox.Show("Enter User Name")
                Exit Sub
            End If
        End If


        ' Clicking again with unchanged inputs keeps the current list. The flag is cleared before
        ' connecting, so after a failed connection a new click does not retry until an input
        ' changes.
        If Not _isServerNameChanged Then
            Exit Sub
        End If
        _isServerNameChanged = False

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        EnableButton(False)
        ' The old list is dropped before connecting, so a failure leaves the box empty rather than
        ' showing another server's databases.
        cmbDatabase.DataSource = Nothing : cmbDatabase.Items.Clear()
        ' An empty returned string means the connection succeeded.
        errConnect = clsSQL.ConnectSqlServer(srv, isWinAuth, txtUser.Text.Trim(), txtPassword.Text.Trim())
        If errConnect <> "" Then
            EnableButton(True)
            System.Windows.Forms.Cursor.Current = Cursors.Default
            clsLog.Write(errConnect)
            MessageBox.Show("Can not connect to SQL Server")
            Exit Sub
        End If

        err = ""
        dt = clsSQL.fillDataBase(err)
        EnableButton(True)
        System.Windows.Forms.Cursor.Current = Cursors.Default
        If err <> "" Then
            clsLog.Write(err)
            MessageBox.Show("Can not enumarate Databases")
            Exit Sub
        End If
        If dt Is Nothing Then
            err = "There are no Databases"
            clsLog.Write(err)
            MessageBox.Show(err)
            Exit Sub
        End If
        ' Names are sorted, and the "Name" column serves as both the displayed text and the value.
        Dim dv As DataView = dt.DefaultView
        dv.Sort = "Name"

        cmbDatabase.DataSource = dv
        cmbDatabase.DisplayMember = "Name"
        cmbDatabase.ValueMember = "Name"
    End Sub
    Private Sub cmbServerName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbServerName.Click
    End Sub
    Private Sub cmbServerName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbServerName.SelectedIndexChanged, cmbServerName.TextChanged
        _isServerNameChanged = True
        ' A different server, picked from the list or typed, invalidates the loaded database list
        ' and forces a new listing.
        cmbDatabase.DataSource = Nothing : cmbDatabase.Items.Clear()
    End Sub
    ''' <summary>
    ''' Checks for a server, a user name under SQL authentication (index 0), and a database. The
    ''' password may be empty.
    ''' </summary>
    Private Function testSQL() As Boolean
        Dim isWindowsAuthentication As Boolean

        isWindowsAuthentication = True
        If cmbServerName.Text.Trim = "" Then
            MessageBox.Show("Select Server Name")
            Return False
        End If

        If cmbAuthentication.SelectedIndex = 0 Then
            isWindowsAuthentication = False
            If txtUser.Text.Trim = "" Then
                MessageBox.Show("Enter User Name")
                Return False
            End If
        End If
        If cmbDatabase.Text.Trim = "" Then
            MessageBox.Show("Select Database")
            Return False
        End If
        Return True
    End Function
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        Dim b As Boolean
        Dim err As String, msg As String
        If Not testSQL() Then
            Exit Sub
        End If
        ' And binds tighter than Or here, so the condition reads as (page 1 and planned) or (page
        ' 2 and planned).
        If m_ind = 1 And gaInstallPlan(1) Or _
         (m_ind = 2 And gaInstallPlan(2)) Then
            If txtDataPath.Text.Trim = "" Then
                MessageBox.Show("Select Data Path", gTitle)
                Exit Sub
            End If
            ' The computer name alone or with an instance, so "MYPC\SQLEXPRESS" passes on MYPC, while
            ' "MYPC2", "." or "localhost" is rejected.
            If Not (cmbServerName.Text.ToLower = My.Computer.Name.ToLower() OrElse cmbServerName.Text.ToLower.StartsWith(My.Computer.Name.ToLower() & "\")) Then
                MessageBox.Show("Database must be on the installation computer", gTitle)
                Exit Sub
            End If
        End If
        If gIsNewInstall = False Then
            ' Compares the untrimmed text, so extra spaces alone count as a change and set
            ' gaChange(1). The authentication is compared as text, so an empty or non-numeric saved
            ' value counts as a change.
            If cmbServerName.Text <> clsSQL.ServerName OrElse _
            CStr(cmbAuthentication.SelectedIndex) <> clsSQL.Authentication OrElse _
            txtUser.Text <> clsSQL.UserName OrElse _
            txtPassword.Text <> clsSQL.Password OrElse _
            cmbDatabase.Text <> clsSQL.Database _
            OrElse txtDataPath.Text <> clsSQL.DataPath OrElse cmbLanguage.Text <> clsSQL.Language Then
                cCom.gaChange(1) = "1"
            End If

        End If
        ' Trimmed values are stored before the parameterless ConnectSqlServer call. Authentication
        ' is stored as "1" for Windows and "0" for any other index.
        clsSQL.IsFirstInstallation = chkFirstInstallation.Checked
        clsSQL.ServerName = cmbServerName.Text.Trim
        If cmbAuthentication.SelectedIndex = 1 Then 'windows
            clsSQL.Authentication = "1"
        Else
            clsSQL.Authentication = "0"
        End If
        clsSQL.UserName = txtUser.Text.Trim
        clsSQL.Password = txtPassword.Text.Trim
        clsSQL.Database = cmbDatabase.Text.Trim
        clsSQL.DataPath = txtDataPath.Text.Trim
        ' The language is stored upper-cased.
        clsSQL.Language = cmbLanguage.Text.ToUpper
        EnableButton(False)
        err = clsSQL.ConnectSqlServer()
        If err <> "" Then
            b = False
        Else
            ' For a first installation, an existing database needs confirmation; No, the default
            ' button, re-enables the buttons and stays on the page. For an update, a missing
            ' database stops the page. Each early exit re-enables the buttons disabled above.
            b = clsSQL.IsDBExist(clsSQL.Database)
            If clsSQL.IsFirstInstallation Then
                If b Then
                    b = MessageBox.Show("Database " + clsSQL.Database + " quite exists. Do you want to proceed", gTitle, _
                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No
                    If b Then
                        EnableButton(True)
                        Exit Sub
                    End If
                    b = True
                Else
                    b = True
                End If
            Else
                If Not b Then
                    msg = "Database " & clsSQL.Database & " does not exist. "
                    MessageBox.Show(msg, gTitle)
                    clsLog.Write(msg)
                    EnableButton(True)

                    Exit Sub
                End If
            End If
        End If
        EnableButton(True)

        ' At this point b is False only when the connection failed. Version 8 or lower blocks the
        ' step, and 9 or higher advances the wizard.
        If Not b Then
            msg = "Connection to SQL Server failed."
            MessageBox.Show(msg, gTitle)
        ElseIf clsSQL.VersionMajor < 9 Then
            msg = "Version of SQL Server " + clsSQL.ServerName + " is not high enough. "
            MessageBox.Show(msg, gTitle)
            clsLog.Write(msg)
        Else
            cCom.MoveBy(1)
        End If


    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnDataPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDataPath.Click
        ' Cancelling the dialog leaves the current data path unchanged.
        Dim folderDlg As New FolderBrowserDialog()
        Dim folder As String = ""

        ' Show the FolderBrowserDialog.
        folderDlg.Description = "Please select folder for DB location"
        folderDlg.ShowNewFolderButton = True
        folderDlg.RootFolder = System.Environment.SpecialFolder.Desktop
        Dim res As DialogResult = folderDlg.ShowDialog()
        If (res = DialogResult.OK) Then
            folder = folderDlg.SelectedPath
            txtDataPath.Text = folder
        End If
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        cCom.MoveBy(-1)
    End Sub

    Private Sub btnServerName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnServerName.Click
        Dim dt As DataTable = Nothing
        ' A nonzero item count converts to True, so the servers are enumerated only once per form.
        If cmbServerName.Items.Count Then
            Exit Sub
        End If
        Dim err As String

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

        EnableButton(False)

        err = ""
        dt = clsSQL.fillSqlServers(err)

        EnableButton(True)
        System.Windows.Forms.Cursor.Current = Cursors.Default
        If err <> "" Then
            clsLog.Write(err)
            MessageBox.Show("Can not enumarate SQL Servers")
            Exit Sub
        End If
        If dt Is Nothing Then
            err = "There are no SQL Servers"
            clsLog.Write(err)
            MessageBox.Show(err)
            Exit Sub
        End If
        Dim dv As DataView = dt.DefaultView
        dv.Sort = "Name"
        ' Binding raises the server box's change events, which set the flag and clear the database
        ' list.
        cmbServerName.DataSource = dv
        cmbServerName.DisplayMember = "Name"
        cmbServerName.ValueMember = "Name"
    End Sub

    Private Sub btnDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub frmSql_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        btnNext.Focus()
    End Sub

    ''' <summary>
    ''' Disables navigation and shows the wait label during blocking calls. Refresh paints the label
    ''' at once, because the UI thread stays busy until the call returns. btnDefault, btnSkip and
    ''' btnFinish are not affected.
    ''' </summary>
    Private Sub EnableButton(ByVal isEnable As Boolean)
        btnCancel.Enabled = isEnable
        btnDataPath.Enabled = isEnable
        btnNext.Enabled = isEnable
        btnBack.Enabled = isEnable
        btnServerName.Enabled = isEnable
        lblWait.Visible = Not isEnable
        lblWait.Refresh()
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' ind selects the lstSQL entry and decides which page-specific rules Load and Next apply.
    ''' </summary>
    Public Sub New(ByVal ind As Integer)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_ind = ind
    End Sub

    ''' <summary>
    ''' Changed credentials require a new database listing.
    ''' </summary>
    Private Sub txtUser_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUser.TextChanged
        _isServerNameChanged = True
    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged
        _isServerNameChanged = True
    End Sub

    Private Sub btnSkip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSkip.Click
        Call cCom.Skip(2)
    End Sub

    ''' <summary>
    ''' Runs on each visibility change. In mode "3" it shows Finish, and it never hides the button
    ''' again.
    ''' </summary>
    Private Sub frmSql_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If gModeInstallation = "3" Then
            btnFinish.Visible = True
        End If

    End Sub

    Private Sub btnFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFinish.Click
        Call cCom.Finish(2)
    End Sub
    ''' <summary>
    ''' Fills the data path with the server's own data folder. It writes the server, authentication
    ''' and credentials into clsSQL, but not the database or the path, even if the user later goes
    ''' back. testSQL still demands a database, although this handler never uses it.
    ''' </summary>
    Private Sub btnDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefault.Click
        Dim isConnect As Boolean
        Dim err As String
        If Not testSQL() Then
            Exit Sub
        End If
        clsSQL.ServerName = cmbServerName.Text.Trim
        If cmbAuthentication.SelectedIndex = 1 Then 'windows
            clsSQL.Authentication = "1"
        Else
            clsSQL.Authentication = "0"
        End If
        clsSQL.UserName = txtUser.Text.Trim
        clsSQL.Password = txtPassword.Text.Trim

        EnableButton(False)
        err = clsSQL.ConnectSqlServer()
        If err <> "" Then
            isConnect = False
        Else
            isConnect = True
            txtDataPath.Text = clsSQL.GetSqlDataPath()
        End If
        EnableButton(True)

        If Not isConnect Then
            MessageBox.Show("Connection to SQL Server failed.", gTitle)

        End If
    End Sub

End Class
