' Windows Forms wizard step that gathers the server, authentication, credentials, database and
' data folder for an OLAP setup, checks them, and stores them in a cOLAP settings object taken
' from lstSQL. Load copies the saved values into the controls, and btnNext copies them back, tests
' the OLAP connection and database, and then moves one step forward. The database and server
' drop-downs are filled on demand through cCom.clsSQL. A dirty flag, _isServerNameChanged, tracks
' changes to the server, authentication or credentials, so the database list is fetched again only
' after such a change. EnableButton wraps every blocking call so the user cannot navigate while it
' runs.
Imports Microsoft.Win32
Imports System
Imports System.Windows.Forms
Imports System.Data.SqlClient

''' <summary>
''' represent OLAP Server step to setup
''' </summary>
''' <remarks>
''' </remarks>
Public Class frmOlap
    ''' <summary>
    ''' Dirty flag that the server, authentication, user and password handlers set; cmbDatabaseClick
    ''' reads and clears it, so a database list is fetched only once per set of connection inputs.
    ''' </summary>
    Private _isServerNameChanged As Boolean = False
    Private txtSqlParam As String
    ''' <summary>
    ''' Index into lstSQL that picks the settings object for this step; it is 3 unless the
    ''' constructor that takes an index is used.
    ''' </summary>
    Dim m_ind As Integer
    ''' <summary>
    ''' Settings object shared through lstSQL; Load reads from it and btnNext writes into it, so
    ''' later steps see what was entered here.
    ''' </summary>
    Dim clsOLAP As cOLAP

    Public Sub New()

        m_ind = 3
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Sub New(ind As Integer)

        m_ind = 3
        ' This call is required by the designer.
        InitializeComponent()
        ' Set after InitializeComponent, so the value passed in replaces the default of 3.
        m_ind = ind
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub cmbAuthentication_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAuthentication.SelectedIndexChanged
        cmbAuthenticationSelectedIndexChanged()
    End Sub
    ''' <summary>
    ''' Index 0 is SQL Server login, which needs a user name. Index 1 is integrated security, where
    ''' the credential boxes are blanked and locked. Any change of method makes the database list
    ''' stale.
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

    Private Sub frmOlap_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' When gCancelStart is already set, the form closes without asking; otherwise answering No
        ' keeps the form open.
        If Not gCancelStart Then
            If MessageBox.Show(gCancel, gTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                cCom.CancelClick()

            Else
                e.Cancel = True
                Exit Sub
            End If
        End If
    End Sub

    Private Sub frmOlap_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Setting the index raises the authentication handler, which blanks the credentials, so
        ' this must come before the saved user and password are restored below.
        cmbAuthentication.SelectedIndex = 1
        cmbLanguage.SelectedIndex = 0

        ' Back is hidden when this is the first step of the wizard.
        If gcurInd = 0 Then btnBack.Visible = False

        Dim msg As String = ""
        Dim isOLAP = False
        lblLanguage.Visible = False
        cmbLanguage.Visible = False

        clsOLAP = lstSQL(m_ind)

        msg = clsOLAP.Title
        lblTitle.Text = msg

        If (gInstallPlan.Substring(1, 1) = "1") Then
        End If
        If gIsNewInstall Then

        End If
        If (Not gIsNewInstall) Or (isOLAP) Then

        End If

        ' Assigning the text raises TextChanged, which marks the connection dirty and empties the
        ' database list, so the saved database is restored only after this.
        cmbServerName.Text = clsOLAP.ServerName
        If (cmbServerName.Text.Trim = "") Then cmbServerName.Text = My.Computer.Name

        Try
            ' The value saved for this step is the string "0" or "1". A missing, non-numeric or
            ' out-of-range value throws, and the catch falls back to Windows authentication.
            cmbAuthentication.SelectedIndex = Integer.Parse(clsOLAP.Authentication)
        Catch ex As Exception
            cmbAuthentication.SelectedIndex = 1
        End Try
        txtUser.Text = clsOLAP.UserName
        txtPassword.Text = clsOLAP.Password

        cmbDatabase.Text = clsOLAP.Database
        If cmbDatabase.Text.Trim = "" Then cmbDatabase.Text = gOLAP_DBName

        If gModeInstallation = "1" Or gModeInstallation = "2" Then

        End If

        Me.Text = gTitle

        ' Mode "3" keeps the data path fields visible but read-only and hides the
        ' first-installation choice; other modes start with a new database.
        If gModeInstallation = "3" Then
            chkFirstInstallation.Visible = False
            txtDataPath.Enabled = False
            btnDataPath.Enabled = False
            btnDefault.Enabled = False
        Else
            chkFirstInstallation.Checked = True
        End If
        ' Without item 3 of the install plan, the data folder and first-installation controls are
        ' hidden entirely.
        If Not gaInstallPlan(3) Then
            chkFirstInstallation.Visible = False
            lblDataPath.Visible = False
            txtDataPath.Visible = False
            btnDataPath.Visible = False
            btnDefault.Visible = False
        End If
    End Sub

    Private Sub cmbDatabase_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDatabase.Click
        ' A database is listed from the server only when an existing one is to be used; for a
        ' first installation the user types a new name.
        If Not chkFirstInstallation.Checked Then
            cmbDatabaseClick()
        End If


    End Sub
    ''' <summary>
    ''' Checks the inputs, connects with the current credentials, and binds a name-sorted list of
    ''' databases to the combo box. ConnectSqlServer and fillDataBase report failure through a
    ''' non-empty message, which is logged before the user is told.
    ''' </summary>
    Private Sub cmbDatabaseClick()
        Dim dt As DataTable
        Dim dv As DataView

        Dim isUseIntegratedSecurity As Boolean = True
        Dim serverName As String
        Dim msg As String

        If cmbServerName.Text.Trim = "" Then
            MessageBox.Show("Choose Server Name")
            Exit Sub
        End If

        serverName = cmbServerName.Text
        If cmbAuthentication.SelectedIndex = 0 Then
            isUseIntegratedSecurity = False
            If Me.txtUser.Text.Trim = "" Then
                MessageBox.Show("Enter User Name")
                Exit Sub
            End If
        End If
        ' Nothing has changed since the last fetch, so the current list is kept.
        If Not _isServerNameChanged Then Exit Sub
        ' Cleared before connecting, so after a failed attempt further clicks do nothing until the
        ' server, authentication, user or password changes again.
        _isServerNameChanged = False
        Cursor.Current = Cursors.WaitCursor


        EnableButton(False)

        cmbDatabase.DataSource = Nothing
        cmbDatabase.Items.Clear()

        msg = cCom.clsSQL.ConnectSqlServer(serverName, isUseIntegratedSecurity, txtUser.Text.Trim, txtPassword.Text.Trim)

        If msg <> "" Then
            EnableButton(True)
            Cursor.Current = Cursors.Default
            clsLog.Write(msg)
            MessageBox.Show("Can not connect to SQL Server")
            Exit Sub
        End If

        msg = ""
        dt = cCom.clsSQL.fillDataBase(msg)
        EnableButton(True)
        Cursor.Current = Cursors.Default

        If msg <> "" Then
            clsLog.Write(msg)
            MessageBox.Show("Can not enumarate Databases")
            Exit Sub
        End If

        If dt Is Nothing Then
            msg = "There are no Databases"
            clsLog.Write(msg)
            MessageBox.Show(msg)

            Exit Sub
        End If

        ' The table's "Name" column serves as the sort key, the display text and the value.
        dv = dt.DefaultView
        dv.Sort = "Name"
        cmbDatabase.DataSource = dv
        cmbDatabase.DisplayMember = "Name"
        cmbDatabase.ValueMember = "Name"

    End Sub
    Private Sub cmbServerName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbServerName.Click

    End Sub
    ''' <summary>
    ''' Handles both selection and typing, so each keystroke in the server name drops the database
    ''' list and marks it for refetch.
    ''' </summary>
    Private Sub cmbServerName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbServerName.SelectedIndexChanged, cmbServerName.TextChanged
        _isServerNameChanged = True
        cmbDatabase.DataSource = Nothing
        cmbDatabase.Items.Clear()

    End Sub

    ''' <summary>
    ''' Validates the form only and does not connect. It requires a server, a user name under SQL
    ''' Server login, and a database name.
    ''' </summary>
    Private Function testSQL() As Boolean

        Dim isUseIntegratedSecurity As Boolean = True

        If cmbServerName.Text.Trim = "" Then
            MessageBox.Show("Select Server Name")
            Return False
        End If

        If cmbAuthentication.SelectedIndex = 0 Then
            isUseIntegratedSecurity = False
            If Me.txtUser.Text.Trim = "" Then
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

        Dim isOlapConnected, isDBExist As Boolean

        If Not testSQL() Then Exit Sub

        Dim isFirstInstallation As Boolean

        If txtDataPath.Text.Trim = "" Then
        End If

        If gaInstallPlan(3) Then

            ' The machine name alone or with an instance, so "PC1\SQL2" on machine "PC1" is accepted
            ' and "PC10" is not.
            If Not (cmbServerName.Text.ToLower = My.Computer.Name.ToLower OrElse cmbServerName.Text.ToLower.StartsWith(My.Computer.Name.ToLower & "\")) Then
                MessageBox.Show("Database must be on the installation computer", gTitle)
                Exit Sub
            End If
        End If
        ' On an upgrade, any difference from the values held in cCom.clsSQL marks item 1 of
        ' gaChange as "1".
        If gIsNewInstall = False Then
            If cmbServerName.Text = cCom.clsSQL.ServerName AndAlso cmbAuthentication.SelectedIndex = CInt(cCom.clsSQL.Authentication) AndAlso txtUser.Text = cCom.clsSQL.UserName AndAlso txtPassword.Text = cCom.clsSQL.Password AndAlso cmbDatabase.Text = cCom.clsSQL.Database AndAlso txtDataPath.Text = cCom.clsSQL.DataPath AndAlso cmbLanguage.Text = cCom.clsSQL.Language Then
            Else
                gaChange(1) = "1"
            End If
        End If

        clsOLAP.IsFirstInstallation = Me.chkFirstInstallation.Checked
        clsOLAP.ServerName = cmbServerName.Text.Trim
        ' Stored as "1" or "0" so that Load can parse it back into the combo index.
        If Me.cmbAuthentication.SelectedIndex = 1 Then
            clsOLAP.Authentication = "1"
        Else
            clsOLAP.Authentication = "0"
        End If


        clsOLAP.UserName = txtUser.Text.Trim
        clsOLAP.Password = txtPassword.Text.Trim
        clsOLAP.Database = cmbDatabase.Text.Trim
        clsOLAP.DataPath = txtDataPath.Text.Trim
        ' The language is stored in upper case.
        clsOLAP.Language = cmbLanguage.Text.ToUpper

        EnableButton(False)
        isOlapConnected = clsOLAP.IsConnectOLAP(clsOLAP.ServerName)

        If isOlapConnected Then

        Else
            MessageBox.Show("Connection to OLAP Server failed.", gTitle)
            EnableButton(True)

            Exit Sub

        End If

        ' Cleared first so that text found in ErrDesc afterwards comes from the IsDBExist call,
        ' not from an earlier one.
        clsOLAP.ErrDesc = ""
        isDBExist = clsOLAP.IsDBExist(clsOLAP.Database)
        If clsOLAP.ErrDesc <> "" Then
            MessageBox.Show(clsOLAP.ErrDesc, gTitle)
            EnableButton(True)
            Exit Sub
        End If

        ' First installation with an existing database asks first, with No as the default answer.
        ' With no database it goes ahead. Reusing a database requires that it exists.
        If clsOLAP.IsFirstInstallation Then
            If isDBExist Then
                If MessageBox.Show("Database " & clsOLAP.Database & " quite exists. Do you want to proceed", gTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.No Then
                    EnableButton(True)
                    Exit Sub
                Else
                    isFirstInstallation = True
                End If
            Else
                isFirstInstallation = True
            End If
        Else
            If Not isDBExist Then
                MessageBox.Show("Database " & clsOLAP.Database & " does not exist", gTitle)
                EnableButton(True)
                Exit Sub
            End If
        End If

        EnableButton(True)
        ' Reached only after every check has passed; the settings stay in clsOLAP for the next
        ' step.
        Call MoveBy(1)

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub btnDataPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDataPath.Click
        Dim FolderBrowserDialog1 As New FolderBrowserDialog
        Dim SelectedDirectory As String = ""
        With FolderBrowserDialog1
            ' Descripcion
            .Description = "Please select folder for DB location"
            ' Mostrar el boton "Crear Nueva Carpeta".
            .ShowNewFolderButton = True
            ' Seleccionar el Escritorio como direccion raiz.
            .RootFolder = System.Environment.SpecialFolder.Desktop
            ' Mostrar
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                ' On Cancel the current path is left unchanged.
                SelectedDirectory = .SelectedPath
                Me.txtDataPath.Text = SelectedDirectory


            End If
        End With
    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        MoveBy(-1)
    End Sub

    Private Sub btnServerName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerName.Click

        ' Servers are enumerated only once, while the list is still empty.
        If cmbServerName.Items.Count > 0 Then Exit Sub
        Dim dt As DataTable
        Dim dv As DataView


        Cursor.Current = Cursors.WaitCursor
        EnableButton(False)

        Dim msg As String = ""
        dt = cCom.clsSQL.fillSqlServers(msg)
        EnableButton(True)
        Cursor.Current = Cursors.Default

        If msg <> "" Then
            clsLog.Write(msg)
            MessageBox.Show("Can not enumarate SQL Servers")
            Exit Sub
        End If
        If dt Is Nothing Then
            msg = "There are no SQL Servers"
            clsLog.Write(msg)
            MessageBox.Show(msg)
            Exit Sub
        End If

        dv = dt.DefaultView
        dv.Sort = "Name"
        ' Binding the list changes the server text, which clears the database list through the
        ' server-name handler.
        cmbServerName.DataSource = dv
        cmbServerName.DisplayMember = "Name"
        cmbServerName.ValueMember = "Name"


    End Sub

    Private Sub btnDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub frmOlap_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        btnNext.Focus()
    End Sub
    ''' <summary>
    ''' The connection and enumeration calls run on the UI thread, so the wait label is refreshed at
    ''' once to be painted before the form blocks.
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

    Private Sub txtUser_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUser.TextChanged
        ' Also fires when the authentication handler blanks the box, so switching methods always
        ' marks the connection dirty.
        _isServerNameChanged = True
    End Sub
    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged
        _isServerNameChanged = True

    End Sub


    Private Sub btnSkip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSkip.Click
        cCom.Skip(2)
    End Sub

    Private Sub frmOlap_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        ' The Finish button appears only in installation mode "3".
        If gModeInstallation = "3" Then btnFinish.Visible = True
    End Sub
    Private Sub btnFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFinish.Click
        cCom.Finish(2)
    End Sub

    ''' <summary>
    ''' Connects with the form's settings and fills the data folder with the server's default data
    ''' path. testSQL still demands a database name even though none is used here.
    ''' </summary>
    Private Sub btnDefault_Click(sender As Object, e As EventArgs) Handles btnDefault.Click
        If Not testSQL() Then Exit Sub


        Dim msg As String
        Dim isConnect As Boolean

        ' These settings go into the shared cCom.clsSQL, the same values btnNext compares against
        ' on an upgrade, so this button changes that comparison's baseline.
        cCom.clsSQL.ServerName = cmbServerName.Text.Trim
        If Me.cmbAuthentication.SelectedIndex = 1 Then
            cCom.clsSQL.Authentication = "1"
        Else
            cCom.clsSQL.Authentication = "0"
        End If
        cCom.clsSQL.UserName = txtUser.Text.Trim
        cCom.clsSQL.Password = txtPassword.Text.Trim
        EnableButton(False)
        msg = cCom.clsSQL.ConnectSqlServer()
        If msg <> "" Then
            isConnect = False
        Else
            isConnect = True
            txtDataPath.Text = cCom.clsSQL.GetSqlDataPath
        End If
        EnableButton(True)

        If Not isConnect Then
            MessageBox.Show("Connection to SQL Server failed.", gTitle)
            Exit Sub
        End If

    End Sub
End Class
