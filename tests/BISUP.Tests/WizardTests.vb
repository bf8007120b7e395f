Imports System.IO
Imports System.Net.Sockets
Imports BI_SUP
Imports BI_SUP.cCom

''' <summary>
''' Each test runs its body through Wizard.OnUiThread, so pages are built, shown and disposed on one
''' STA thread, and every folder from NewInstallDir is deleted once that thread has ended. Tests
''' share cCom's globals such as lstForms, gcurInd and clsIIS, so the assembly turns off parallel
''' test runs.
''' </summary>
Public Class WizardTests

    ''' <summary>
    ''' Every case passes plan "000000", so only the mode picks the first page. Start stores the
    ''' plan in gModifyPlan for mode "2" and in gInstallPlan for the other modes.
    ''' </summary>
    <Theory>
    <InlineData("1", "000000", GetType(frmETL))>
    <InlineData("2", "000000", GetType(frmETL))>
    <InlineData("3", "000000", GetType(frmETL))>
    <InlineData("4", "000000", GetType(frmInstallation))>
    Public Sub StartsInEachModeOnItsFirstPage(ByVal mode As String, ByVal plan As String, ByVal firstPage As Type)
        OnUiThread(Sub()
                       Start(mode, plan, NewInstallDir())
                       Assert.IsType(firstPage, lstForms(0))
                       Assert.True(lstForms(0).Visible)
                       Assert.Equal(0, gcurInd)
                   End Sub)
    End Sub

    <Fact>
    Public Sub NextAndBackMoveThroughThePagesOfThePlan()
        OnUiThread(Sub()
                       ' ETL only: the main folder page, the ETL folder page, the TK database page, status, install
                       Start("1", "000010", NewInstallDir())
                       ' The test checks the whole list of page types in order, because the
                       ' indexes clicked below depend on it; plan "000010" gives five pages with
                       ' frmETL twice.
                       Assert.Equal({GetType(frmETL), GetType(frmETL), GetType(frmSql), GetType(frmStatus), GetType(frmInstallation)},
                                    lstForms.Select(Function(f) f.GetType()).ToArray())
                       ' Each btnNext moves gcurInd up by one and hides the page it leaves. After
                       ' two clicks index 2 (frmSql) is the only one of the first three that is
                       ' visible.
                       Click(CurrentPage(), "btnNext")
                       Assert.Equal(1, gcurInd)
                       Click(CurrentPage(), "btnNext")
                       Assert.Equal(2, gcurInd)
                       Assert.True(lstForms(2).Visible)
                       Assert.False(lstForms(1).Visible)
                       ' Two btnBack clicks must bring gcurInd back to 0 and hide frmSql at index
                       ' 2 again.
                       Click(CurrentPage(), "btnBack")
                       Click(CurrentPage(), "btnBack")
                       Assert.Equal(0, gcurInd)
                       Assert.True(lstForms(0).Visible)
                       Assert.False(lstForms(2).Visible)
                   End Sub)
    End Sub

    <Fact>
    Public Sub FinishGoesToTheStatusPage()
        OnUiThread(Sub()
                       ' an upgrade of the ETL part: the main and ETL folder pages, the TK database page, status, install
                       Start("3", "000010", NewInstallDir())
                       ' From page 0, btnFinish goes straight to the frmStatus page (index 3 for
                       ' this plan) and skips the folder and database pages between.
                       Click(CurrentPage(), "btnFinish")
                       Assert.IsType(Of frmStatus)(CurrentPage())
                       Assert.True(CurrentPage().Visible)
                       Assert.False(lstForms(0).Visible)
                   End Sub)
    End Sub

    <Fact>
    Public Sub CancelAsksAndExits()
        OnUiThread(Sub()
                       Start("1", "000000", NewInstallDir())
                       ' The answering timer has to be started before the click: the confirmation
                       ' box is modal, so Click does not return until the timer answers Yes from
                       ' inside the box's loop.
                       Dim asked = AnswerMessageBox(DialogResult.Yes)
                       Click(CurrentPage(), "btnCancel")
                       ' gTitle among the caption and text shows that the wizard's own box was
                       ' answered. After Yes, gCancelStart is set and page 0 is hidden.
                       Assert.Contains(gTitle, asked)
                       Assert.True(gCancelStart)
                       Assert.False(lstForms(0).Visible)
                   End Sub)
    End Sub

    <Fact>
    Public Sub IisPageListsTheSitesOfIis()
        ' NewInstallDir records this folder, so OnUiThread deletes it after the test, although it
        ' was made outside the UI thread; the trailing "\" is trimmed before Path.Combine.
        Dim config As String = Path.Combine(NewInstallDir().TrimEnd("\"c), "applicationHost.config")
        File.WriteAllText(config,
            "<configuration><system.applicationHost><sites>" &
            "<site name=""Reports"" id=""2""><application path=""/""><virtualDirectory path=""/"" physicalPath=""/srv/r"" /></application></site>" &
            "<site name=""Default Web Site"" id=""1""><application path=""/""><virtualDirectory path=""/"" physicalPath=""/srv/w"" /></application></site>" &
            "</sites></system.applicationHost></configuration>")
        ' Both the variable and the registry key are set before OnUiThread, so they are already in
        ' place when Start builds the pages.
        Environment.SetEnvironmentVariable("IIS_CONFIG", config)
        EnsureIisKey()
        OnUiThread(Sub()
                       ' Plan "000001" adds exactly one frmIIS; Single fails if there is none or
                       ' more than one. Setting gcurInd before Show makes it the current page.
                       Start("1", "000001", NewInstallDir())
                       Dim page As Form = lstForms.OfType(Of frmIIS)().Single()
                       gcurInd = lstForms.IndexOf(page)
                       page.Show()
                       Application.DoEvents()
                       Dim sites = DirectCast(page.Controls.Find("cmbWebSite", True)(0), ComboBox).Items.Cast(Of String)().ToList()
                       ' The expected order is the reverse of the order in the file, so the page
                       ' must sort site names rather than keep them as read.
                       Assert.Equal({"Default Web Site", "Reports"}, sites)
                   End Sub)
    End Sub

    <Fact>
    Public Sub SettingsWrittenToSuppBiAreReadBack()
        ' Both Start calls use this same folder, so the second run finds the settings file that
        ' the first run wrote.
        Dim installDir As String = NewInstallDir()
        EnsureIisKey()
        OnUiThread(Sub()
                       Start("1", "000011", installDir)
                       With lstSQL(0)
                           .ServerName = "127.0.0.1"
                           .Authentication = "0"
                           .UserName = "sa"
                           .Password = "p@ss"
                           .Database = "TKSQL"
                       End With
                       clsETL.Path = "/opt/bi/ETL"
                       clsIIS.NameSiteWS = "Reports"
                       clsIIS.Port = "8080"
                       clsIIS.ModeIIS = 2
                       clsIIS.AnonymousUserPass = "secret"
                       ' WriteIni saves the values set above into the installation folder, without
                       ' going through the pages.
                       Dim ini As New cIni()
                       ini.WriteIni()

                       ' a later run (upgrade) reads them back in cCom.Main
                       clsETL.Path = ""
                       ' clsETL.Path is cleared and Start("3", "000000") resets the plan first, so
                       ' the checks below pass only if Main reads the saved values back, including
                       ' plan "000011".
                       Start("3", "000000", installDir)
                       Assert.Equal("000011", gInstallPlan)
                       Assert.Equal("127.0.0.1", lstSQL(0).ServerName)
                       Assert.Equal("sa", lstSQL(0).UserName)
                       Assert.Equal("p@ss", lstSQL(0).Password)
                       Assert.Equal("TKSQL", lstSQL(0).Database)
                       Assert.Equal("/opt/bi/ETL", clsETL.Path)
                       Assert.Equal("Reports", clsIIS.NameSiteWS)
                       Assert.Equal("8080", clsIIS.Port)
                       Assert.Equal(2, clsIIS.ModeIIS)
                       Assert.Equal("secret", clsIIS.AnonymousUserPass)
                   End Sub)
    End Sub

    <SqlServerFact>
    Public Sub SqlPageListsTheDatabasesOfTheServerAndAgainForATypedOne()
        OnUiThread(Sub()
                       Start("1", "000010", NewInstallDir())
                       ' The first frmSql is made the current page and shown, then filled in as a
                       ' user would, with SQL authentication at index 0.
                       Dim page As Form = lstForms.OfType(Of frmSql)().First()
                       gcurInd = lstForms.IndexOf(page)
                       page.Show()
                       Application.DoEvents()
                       page.Controls.Find("cmbServerName", True)(0).Text = "127.0.0.1"
                       DirectCast(page.Controls.Find("cmbAuthentication", True)(0), ComboBox).SelectedIndex = 0
                       page.Controls.Find("txtUser", True)(0).Text = SqlServerFact.User
                       page.Controls.Find("txtPassword", True)(0).Text = SqlServerFact.Password
                       Dim cmb = DirectCast(page.Controls.Find("cmbDatabase", True)(0), ComboBox)
                       ' The timer is started before listing so that any error box gets OK;
                       ' Assert.Empty then proves that no box appeared.
                       Dim boxes = AnswerMessageBox(DialogResult.OK)
                       ' Control.OnClick is protected, so it is called by reflection to raise
                       ' Click on the database combo, which starts the listing.
                       Dim onClick = GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                       onClick.Invoke(cmb, {EventArgs.Empty})
                       Assert.Empty(boxes)
                       ' Items are DataRowView rows. Their "Name" values must match UserDatabases
                       ' in content and order.
                       Dim listed = cmb.Items.Cast(Of DataRowView)().Select(Function(r) CStr(r("Name"))).ToList()
                       Assert.Equal(SqlServerFact.UserDatabases(), listed)
                       ' then a server typed by hand, where no SQL Server answers: the old list goes and a new listing is tried
                       page.Controls.Find("cmbServerName", True)(0).Text = "127.0.0.1,1"
                       ' The timer stops only after it has answered a box, so the one started
                       ' earlier is still running and catches this connection error, adding its
                       ' caption and text to boxes.
                       onClick.Invoke(cmb, {EventArgs.Empty})   ' the box is answered by the timer still waiting from the first listing
                       Assert.Contains("Can not connect to SQL Server", boxes)
                       Assert.Empty(cmb.Items)
                   End Sub)
    End Sub
End Class

''' <summary>Runs only while the SQL Server stand-in answers on 127.0.0.1:1433.</summary>
Public Class SqlServerFact
    Inherits FactAttribute

    ''' <summary>
    ''' The two-argument If returns the default when the environment variable is Nothing.
    ''' </summary>
    Public Shared ReadOnly User As String = If(Environment.GetEnvironmentVariable("BISUP_TEST_SQL_USER"), "sa")
    Public Shared ReadOnly Password As String = If(Environment.GetEnvironmentVariable("BISUP_TEST_SQL_PASSWORD"), "")

    ''' <summary>
    ''' xUnit builds this attribute when it reads the test. Skip is set here, and stays set if the
    ''' connection fails.
    ''' </summary>
    Public Sub New()
        Try
            Using tcp As New TcpClient()
                ' Wait returns False after one second if the connection has not opened; a refused
                ' connection throws and is swallowed by the empty Catch.
                If tcp.ConnectAsync("127.0.0.1", 1433).Wait(1000) AndAlso tcp.Connected Then Return
            End Using
        Catch ex As Exception
        End Try
        Skip = "the SQL Server stand-in does not answer on 127.0.0.1:1433"
    End Sub

    ''' <summary>The server's databases other than the system ones, sorted as the page sorts them.</summary>
    Public Shared Function UserDatabases() As List(Of String)
        Dim names As New List(Of String)
        ' It uses the same User and Password that the test types into the page.
        Using cn As New System.Data.SqlClient.SqlConnection("Data Source=127.0.0.1;User ID=" & User & ";Password=" & Password)
            cn.Open()
            Using cm As New System.Data.SqlClient.SqlCommand("SELECT name FROM sys.databases", cn), rd = cm.ExecuteReader()
                While rd.Read()
                    names.Add(rd.GetString(0))
                End While
            End Using
        End Using
        ' ToLower matches the four system databases in any case; the rest are sorted with the
        ' current culture.
        Return names.Where(Function(n) Not {"master", "model", "msdb", "tempdb"}.Contains(n.ToLower())).OrderBy(Function(n) n, StringComparer.CurrentCulture).ToList()
    End Function
End Class
