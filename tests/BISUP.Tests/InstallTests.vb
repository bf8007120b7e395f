Imports System.Diagnostics
Imports System.IO
Imports System.Xml
Imports BI_SUP
Imports BI_SUP.cCom

''' <summary>
''' Installations run by the wizard as a person runs it: each test builds its own install media
''' (InstallMedia), fills the pages and lets frmInstallation run Install_Create against the SQL
''' Server stand-in (PostgreSQL behind it), the Analysis Services and IIS stand-ins.
''' </summary>
Public Class InstallTests

    <SqlServerFact>
    Public Sub FirstInstallationCreatesAndConfiguresEverything()
        Using t As New Install()
            ' The plan "111111" sets every position: going by frmStatus, positions 0 to 3 are the
            ' four database entries, 4 the ETL files and 5 the web site; the default mode "1"
            ' makes Run build fresh media first.
            t.Run("111111")
            ' AnswerBoxes records the text of every message box except the question about
            ' installing over an existing database, so an empty list means the run showed no error
            ' or warning.
            Assert.Empty(t.Boxes)
            ' TK: its scripts ran on the existing database
            Assert.Equal("8.09", Psql(t.TK, "SELECT version FROM tk_bi_version"))
            ' Cyrefen and DWH restored from their .bak, then their scripts; the DWH jobs script ran
            Assert.Equal("media", Psql(t.Cyrefen, "SELECT made FROM media_made"))
            ' The same version is expected in TK, Cyrefen and DWH, so each database's own scripts
            ' must have run after it was created or restored.
            Assert.Equal("8.09", Psql(t.Cyrefen, "SELECT version FROM bi_upgrade"))
            Assert.Equal("8.09", Psql(t.DWH, "SELECT version FROM dbo.admin_bi_version"))
            ' The ORDER BY inside string_agg gives a fixed, comma-joined order however the rows
            ' were inserted, so one string comparison catches a missing, extra or renamed job.
            Assert.Equal("INTL,TimeKeeperApp,TimeKeeperBI_Dwh,TimeKeeper_Dwh_Clocks,TimeKeeper_Update_New_Users",
                         Psql(t.DWH, "SELECT string_agg(job_name, ',' ORDER BY job_name) FROM dbo.admin_jobs"))
            ' The DWH must record this run's unique OLAP name, which ties the DWH to the catalog
            ' checked next.
            Assert.Equal(t.OLAP, Psql(t.DWH, "SELECT olap_db_name FROM dbo.admin_olap_connection"))
            ' OLAP restored from its .abf and pointed at the DWH's server
            Dim cube As New XmlDocument()
            ' Catalogs live as <name>.xml in the folder that the Install constructor puts in
            ' XMLA_CATALOGS, which is t.Catalogs.
            cube.Load(Path.Combine(t.Catalogs, t.OLAP & ".xml"))
            ' The media catalog's data source names BUILDSERVER (set in InstallMedia.Build), so
            ' this passes only if the installer rewrote it to this machine; the trailing ";" stops
            ' a longer server name from matching.
            Assert.Contains("Data Source=" & Environment.MachineName & ";", cube.SelectSingleNode("//DataSource/@ConnectionString").Value)
            ' ETL files copied, TimeKeeperApp pointed at the DWH
            Dim etl As New XmlDocument()
            ' The lower-case k matches the renaming done in InstallMedia.Build when the ETL files
            ' are copied.
            etl.Load(Path.Combine(t.Target, "ETL", "Debug", "TimekeeperApp.exe.config"))
            ' The trailing ";" makes the catalog name match whole, so a name that merely starts
            ' with t.DWH fails.
            Assert.Contains("Initial Catalog=" & t.DWH & ";", etl.SelectSingleNode("//setting[@name='Rep_ConnectionString']/value").InnerText)
            ' web files copied, web.config pointed at the installed databases
            Dim web As New XmlDocument()
            web.Load(Path.Combine(t.Target, "Cyrefen", "web.config"))
            ' Both keys are checked, so web.config must point at two databases: the restored
            ' Cyrefen one and the TK one that already existed.
            Assert.Contains("Initial Catalog=" & t.Cyrefen & ";", web.SelectSingleNode("//appSettings/add[@key='ConnectionString']/@value").Value)
            Assert.Contains("Initial Catalog=" & t.TK & ";", web.SelectSingleNode("//appSettings/add[@key='LavieDB']/@value").Value)
            ' This holds when the assembly was copied to the target's bin, or when the
            ' repository's Web/bin has no such assembly to copy, so the check still passes where
            ' the web project was never built.
            Assert.True(File.Exists(Path.Combine(t.Target, "Cyrefen", "bin", "MIVERIX.Web.dll")) OrElse Not File.Exists(Path.Combine(RepoRoot(), "Web", "bin", "MIVERIX.Web.dll")))
            ' the virtual directory and its pool in IIS
            Dim iis As New XmlDocument()
            iis.Load(t.IisConfig)
            ' The constructor's config holds only Default Web Site at "/", so this application can
            ' exist only if the install added it there (mode 0, a virtual directory, the default
            ' IisMode).
            Dim app As XmlElement = iis.SelectSingleNode("//site[@name='Default Web Site']/application[@path='/" & gCyrefen_WebName & "']")
            Assert.NotNull(app)
            Assert.Equal(gCyrefen_WebName, app.GetAttribute("applicationPool"))
            ' The expected path is built with a backslash as text, so the installer's physical
            ' path must match this exact form, separator included.
            Assert.Equal(t.Target & "\" & gCyrefen_SDir, app.SelectSingleNode("virtualDirectory[@path='/']/@physicalPath").Value)
            ' The install must also add a pool named after the web name, besides linking the
            ' application to it.
            Assert.NotNull(iis.SelectSingleNode("//applicationPools/add[@name='" & gCyrefen_WebName & "']"))
            ' Supp_BI.xml
            Dim ini As New XmlDocument()
            ' Supp_BI.xml (gIniName) is written into the install folder by a run that ends well;
            ' the failure tests below check that it is absent.
            ini.Load(Path.Combine(t.InstallDir, gIniName))
            Assert.Equal("111111", ini.SelectSingleNode("/ini/Plan/InstallPlan").InnerText)
            Assert.Equal(t.Cyrefen, ini.SelectSingleNode("/ini/Cyrefen/Database").InnerText)
            Assert.Equal(t.Target & "\ETL", ini.SelectSingleNode("/ini/ETL/Path").InnerText)
        End Using
    End Sub

    <SqlServerFact>
    Public Sub AFailingScriptRollsTheInstallationBack()
        Using t As New Install()
            ' Build adds Zz_Broken.sql, which selects from a table that does not exist, to the DWH
            ' scripts of this run's media.
            t.FailingDwhScript = True
            t.Run("111111")
            ' The failure message joins every box text and the log, so a failing assertion shows
            ' what the installer reported.
            Assert.True(t.Boxes.Any(Function(s) s.Contains("Errors Sql Server Installation")), String.Join(" | ", t.Boxes) & t.Log())
            ' TK is left out because the constructor created it before the run; both names are
            ' lower-cased because the databases are created unquoted. A count of "0" means both
            ' restored databases were dropped again.
            Assert.Equal("0", Psql("postgres", "SELECT count(*) FROM pg_database WHERE datname IN ('" & t.Cyrefen.ToLower() & "', '" & t.DWH.ToLower() & "')"))
            Assert.False(File.Exists(Path.Combine(t.Catalogs, t.OLAP & ".xml")))
            Assert.False(File.Exists(Path.Combine(t.InstallDir, gIniName)))
        End Using
    End Sub

    <SqlServerFact>
    Public Sub AMissingScriptFolderIsReportedAndRolledBack()
        Using t As New Install()
            t.MissingTkScripts = True
            ' "100000" installs only position 0, TK, whose script folder Build deleted.
            t.Run("100000")
            ' An "error Create" box and no Supp_BI.xml together show the failure was reported and
            ' nothing was recorded as installed.
            Assert.True(t.Boxes.Any(Function(s) s.Contains("error Create")), String.Join(" | ", t.Boxes) & t.Log())
            Assert.False(File.Exists(Path.Combine(t.InstallDir, gIniName)))
        End Using
    End Sub

    ''' <summary>
    ''' A second installation over the first, where the backup of the installed DWH or OLAP database
    ''' fails (a folder stands where its backup file goes; as a copy onto a folder goes into it, the
    ''' OLAP one holds a folder of the catalog file's name): the installation stops and rolls back,
    ''' and the installed database keeps its data.
    ''' </summary>
    <SqlServerFact>
    Public Sub AFailedBackupStopsTheInstallationBeforeTheDatabaseIsReplaced()
        ' Each part gets its own Install, so its databases, folders and catalog are not shared
        ' with the other case.
        For Each part As String In {"DWH", "OLAP"}
            Using t As New Install()
                ' The first run installs what the second run must back up before it can replace
                ' it.
                t.Run("111111")
                Assert.Empty(t.Boxes)
                Dim catalog As String = Path.Combine(t.Catalogs, t.OLAP & ".xml")
                Dim cube As New XmlDocument()
                If part = "DWH" Then
                    ' The table is a marker that only survives if the installed DWH is never
                    ' replaced.
                    Psql(t.DWH, "CREATE TABLE kept (x int)")
                    ' A directory at the backup file's path under Target\BACKUP\DWH means the
                    ' backup file cannot be written there.
                    Directory.CreateDirectory(Path.Combine(t.Target, "BACKUP", "DWH", t.DWH & ".bak"))
                Else
                    cube.Load(catalog)
                    ' Like the DWH table, the Kept attribute survives only if the installed
                    ' catalog is never overwritten.
                    cube.DocumentElement.SetAttribute("Kept", "yes")
                    cube.Save(catalog)
                    Directory.CreateDirectory(Path.Combine(t.Target, "BACKUP", "OLAP", t.OLAP & ".abf", t.OLAP & ".xml"))
                End If
                ' The second run uses the same names and the same target as the first, so it meets
                ' the installed databases and their backup folders.
                t.Run("111111")
                If part = "DWH" Then
                    Assert.Equal("kept", Psql(t.DWH, "SELECT tablename FROM pg_tables WHERE tablename = 'kept'"))
                Else
                    cube.Load(catalog)
                    Assert.Equal("yes", cube.DocumentElement.GetAttribute("Kept"))
                End If
                ' ToLower lets any capitalisation of "backup" in a box text count as the report.
                Assert.True(t.Boxes.Any(Function(s) s.ToLower.Contains("backup")), part & ": " & String.Join(" | ", t.Boxes) & t.Log())
            End Using
        Next
    End Sub

    ''' <summary>
    ''' IIS 7: a new installation whose virtual directory (mode 0) or web site (mode 1) is already
    ''' there points it at the installed web files.
    ''' </summary>
    <SqlServerFact>
    Public Sub AnIis7InstallationPointsTheExistingApplicationOrSiteAtTheWebFiles()
        ' Mode 0 is a virtual directory under Default Web Site and mode 1 a site of its own,
        ' matching frmStatus, where ModeIIS 1 means a web site.
        For Each mode As Integer In {0, 1}
            Using t As New Install()
                ' Run writes this into the InetStp MajorVersion registry value before the pages
                ' start, and IisMode becomes the IIS page's cmbModeIIS index.
                t.IisMajorVersion = 7
                t.IisMode = mode
                ' This config replaces the constructor's: both the application and the site
                ' already exist, pointed at /srv/old, so the install must repoint them rather than
                ' add them.
                File.WriteAllText(t.IisConfig,
                    "<configuration><system.applicationHost><applicationPools><add name=""DefaultAppPool"" /></applicationPools><sites>" &
                    "<site name=""Default Web Site"" id=""1""><application path=""/"" applicationPool=""DefaultAppPool""><virtualDirectory path=""/"" physicalPath=""/var/www/html"" /></application>" &
                    "<application path=""/" & gCyrefen_WebName & """ applicationPool=""DefaultAppPool""><virtualDirectory path=""/"" physicalPath=""/srv/old"" /></application></site>" &
                    "<site name=""" & gCyrefen_WebName & """ id=""2"" physicalPath=""/srv/old""><application path=""/"" applicationPool=""DefaultAppPool""><virtualDirectory path=""/"" physicalPath=""/srv/old"" /></application></site>" &
                    "</sites></system.applicationHost></configuration>")
                t.Run("111111")
                Assert.Empty(t.Boxes)
                Dim iis As New XmlDocument()
                iis.Load(t.IisConfig)
                ' Only the node that the chosen mode has to change is checked: the application's
                ' root virtual directory in mode 0, the site's own physicalPath in mode 1.
                Dim pointed As String = If(mode = 0,
                    "//site[@name='Default Web Site']/application[@path='/" & gCyrefen_WebName & "']/virtualDirectory[@path='/']/@physicalPath",
                    "//site[@name='" & gCyrefen_WebName & "']/@physicalPath")
                Assert.Equal(t.Target & "\" & gCyrefen_SDir, iis.SelectSingleNode(pointed).Value)
            End Using
        Next
    End Sub

    <SqlServerFact>
    Public Sub AModifyRunReadsSuppBi()
        Using t As New Install()
            ' "000010" installs only the ETL files, and the Supp_BI.xml it writes is what the
            ' modify run reads.
            t.Run("000010")
            Assert.Empty(t.Boxes)
            Assert.True(File.Exists(Path.Combine(t.InstallDir, gIniName)), t.Log())
            OnUiThread(Sub()
                           ' Fresh settings objects, as in Run, so every value asserted below must
                           ' come from Supp_BI.xml.
                           clsETL = New cETL()
                           clsIni = New cIni()
                           ' Asked "000011" with "000010" present, the expected result is to
                           ' install only what is asked and not present ("000001") and to remove
                           ' what is present and not asked ("000000").
                           Start("2", "000011", t.InstallDir & "\")
                           Assert.Equal("000000", gRemovePlan)
                           Assert.Equal("000001", gInstallPlan)
                           Assert.Equal(t.Target & "\ETL", clsETL.Path)
                           Assert.Equal(Environment.MachineName, lstSQL(0).ServerName)
                           Assert.Equal(t.TK, lstSQL(0).Database)
                           Assert.Equal("sa", lstSQL(0).UserName)
                           ' gInstall_TDir must come back as the target folder the first run
                           ' chose, not a default.
                           Assert.Equal(t.Target, gInstall_TDir)
                       End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' An upgrade whose Supp_BI.xml has no authentication for TK and SQL Server authentication for
    ''' OLAP: the OLAP page shows its own saved login, and the TK page goes on with the one chosen.
    ''' </summary>
    <SqlServerFact>
    Public Sub AnUpgradeTakesTheSavedLoginOfEachPage()
        Using t As New Install()
            ' The same server and user fragment goes into each section of the hand-written file.
            Dim server As String = "<ServerName>" & Environment.MachineName & "</ServerName><UserName>sa</UserName>"
            ' TK's Authentication element is empty, while DWH and OLAP carry "0"; the plan records
            ' TK, DWH and OLAP as present.
            File.WriteAllText(Path.Combine(t.InstallDir, gIniName),
                "<ini><Plan><Version>IBrowse 8.08 01/01/2009</Version><InstallPlan>000100</InstallPlan><PresentPlan>110100</PresentPlan></Plan>" &
                "<BI><Path>" & t.Target & "</Path></BI>" &
                "<TK><Authentication /><Database>" & t.TK & "</Database>" & server & "</TK>" &
                "<DWH><Authentication>0</Authentication><Database>" & t.TK & "</Database>" & server & "</DWH>" &
                "<OLAP><Authentication>0</Authentication><Database>" & t.OLAP & "</Database>" & server & "</OLAP></ini>")
            OnUiThread(Sub()
                           clsETL = New cETL()
                           clsIni = New cIni()
                           Start("3", "000000", t.InstallDir & "\")
                           ' Single fails unless exactly one OLAP page was built for this plan.
                           Dim olap As Form = lstForms.OfType(Of frmOlap)().Single()
                           ' gcurInd is set as MoveBy would set it, so the page's handlers treat
                           ' it as the current page.
                           gcurInd = lstForms.IndexOf(olap)
                           olap.Show()
                           ' DoEvents lets the Load, Shown and VisibleChanged handlers run before
                           ' the controls are read.
                           Application.DoEvents()
                           Assert.Equal(0, DirectCast(olap.Controls.Find("cmbAuthentication", True)(0), ComboBox).SelectedIndex)
                           Assert.Equal("sa", olap.Controls.Find("txtUser", True)(0).Text)
                           olap.Hide()

                           ' First takes the TK page, the first SQL page, as RunPages also assumes
                           ' when it fills in the TK database.
                           Dim tk As Form = lstForms.OfType(Of frmSql)().First()
                           gcurInd = lstForms.IndexOf(tk)
                           tk.Show()
                           Application.DoEvents()
                           DirectCast(tk.Controls.Find("cmbAuthentication", True)(0), ComboBox).SelectedIndex = 0
                           tk.Controls.Find("txtUser", True)(0).Text = "sa"
                           Click(tk, "btnNext")
                           ' Next must move exactly one page on, so the login picked here is
                           ' accepted even though the saved TK authentication was empty.
                           Assert.Equal(lstForms.IndexOf(tk) + 1, gcurInd)
                       End Sub)
        End Using
    End Sub

    <SqlServerFact>
    Public Sub ABackupThenARemoveRun()
        Using t As New Install()
            t.Run("111111")
            ' Mode "5" builds no media, because Run builds media only in mode "1"; the backup has
            ' to leave a copy of Supp_BI.xml in the folder named after the install folder plus
            ' "_back".
            t.Run("111111", "5")
            Assert.True(File.Exists(Path.Combine(t.InstallDir & "_back", gIniName)), t.Log())
            ' Mode "4" then removes everything that was installed.
            t.Run("111111", "4")
            Assert.Empty(t.Boxes)
            Assert.Equal("0", Psql("postgres", "SELECT count(*) FROM pg_database WHERE datname IN ('" & t.Cyrefen.ToLower() & "', '" & t.DWH.ToLower() & "')"))
            Assert.False(File.Exists(Path.Combine(t.Catalogs, t.OLAP & ".xml")))
            Assert.False(Directory.Exists(Path.Combine(t.Target, "ETL")))
            ' A plain text search, so the web name must be gone from sites, applications and pools
            ' alike.
            Assert.DoesNotContain(gCyrefen_WebName, File.ReadAllText(t.IisConfig))
            Assert.False(File.Exists(Path.Combine(t.InstallDir, gIniName)))
        End Using
    End Sub

    <SqlServerFact>
    Public Sub AModifyRunKeepsTheSettingsOfThePartsThatStay()
        Using t As New Install()
            t.Run("111111")
            ' Mode "2" with "111110" keeps everything but position 5, the web site.
            t.Run("111110", "2")
            Assert.Empty(t.Boxes)
            Assert.DoesNotContain(gCyrefen_WebName, File.ReadAllText(t.IisConfig))
            Dim ini As New XmlDocument()
            ini.Load(Path.Combine(t.InstallDir, gIniName))
            Assert.Equal("111110", ini.SelectSingleNode("/ini/Plan/PresentPlan").InnerText)
            ' Supp_BI.xml must keep exactly these sections in this order, with no section for the
            ' web site that was removed.
            Assert.Equal("Plan,BI,TK,DWH,Cyrefen,OLAP,ETL", String.Join(",", ini.DocumentElement.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.Name)))
            Assert.Equal(t.Cyrefen, ini.SelectSingleNode("/ini/Cyrefen/Database").InnerText)
        End Using
    End Sub

    ''' <summary>
    ''' One installation: its media, target folder, catalog folder, IIS configuration and databases
    ''' (unique names, dropped through PostgreSQL at the end). IIS is the IIS 6 one (cIIS).
    ''' </summary>
    Private Class Install
        Implements IDisposable

        ''' <summary>
        ''' Six hex digits of a new GUID after "bt", such as bt3f9a01c2, make every name below
        ''' unique, so runs do not collide with each other or with leftovers.
        ''' </summary>
        Public ReadOnly Id As String = "bt" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Public ReadOnly TK As String = Id & "_TK"
        Public ReadOnly DWH As String = Id & "_DWH"
        Public ReadOnly Cyrefen As String = Id & "_CYR"
        Public ReadOnly OLAP As String = Id & "_UDM"
        Public ReadOnly InstallDir As String = NewDir()
        Public ReadOnly Target As String = NewDir()
        Public ReadOnly Catalogs As String = NewDir()
        ''' <summary>
        ''' The file sits in its own new folder, so Dispose can delete that folder whole.
        ''' </summary>
        Public ReadOnly IisConfig As String = Path.Combine(NewDir(), "applicationHost.config")
        ''' <summary>
        ''' These switches are read when Run builds the media, so they must be set before Run.
        ''' </summary>
        Public FailingDwhScript As Boolean
        Public MissingTkScripts As Boolean
        Public IisMajorVersion As Integer = 6
        Public IisMode As Integer = 0
        ''' <summary>
        ''' Filled by AnswerBoxes on the UI thread while the pages run.
        ''' </summary>
        Public Boxes As New List(Of String)
        ''' <summary>
        ''' Holds the values the constructor finds, including Nothing, so Dispose can put the
        ''' environment back.
        ''' </summary>
        Private ReadOnly saved As New Dictionary(Of String, String)
        ''' <summary>
        ''' Stays Nothing when the registry value was absent, which tells Dispose to delete it
        ''' rather than set it.
        ''' </summary>
        Private savedIis As Object

        Private Shared Function NewDir() As String
            Dim d As String = Path.Combine(Path.GetTempPath(), "bisup_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(d)
            Return d
        End Function

        Public Sub New()
            ' Both variables are saved before being replaced, so a test that fails still restores
            ' them through Dispose.
            For Each v As String In {"XMLA_CATALOGS", "IIS_CONFIG"}
                saved(v) = Environment.GetEnvironmentVariable(v)
            Next
            ' The assertions read catalogs from Catalogs and IIS settings from IisConfig, the
            ' folder and file set here.
            Environment.SetEnvironmentVariable("XMLA_CATALOGS", Catalogs)
            Environment.SetEnvironmentVariable("IIS_CONFIG", IisConfig)
            File.WriteAllText(IisConfig,
                "<configuration><system.applicationHost><applicationPools><add name=""DefaultAppPool"" /></applicationPools><sites>" &
                "<site name=""Default Web Site"" id=""1""><application path=""/"" applicationPool=""DefaultAppPool""><virtualDirectory path=""/"" physicalPath=""/var/www/html"" /></application></site>" &
                "</sites></system.applicationHost></configuration>")
            ' CreateSubKey opens the key, creating it if needed, so the old MajorVersion can be
            ' saved even on a machine without one.
            Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Microsoft\InetStp")
                savedIis = k.GetValue("MajorVersion")
            End Using
            ' TK is not restored from a backup; its scripts run on this existing database.
            Psql("postgres", "CREATE DATABASE " & TK.ToLower())
        End Sub

        ''' <summary>A run of the mode (a first installation unless told) with the plan, page by page, until the installer ends.</summary>
        Public Sub Run(ByVal plan As String, Optional ByVal mode As String = "1")
            ' Media is built only in mode "1", into the same install folder that later runs read.
            If mode = "1" Then InstallMedia.Build(InstallDir, Me)
            ' The version is set before the pages, so the installer sees the IIS version this test
            ' chose.
            Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Microsoft\InetStp")
                k.SetValue("MajorVersion", IisMajorVersion)
            End Using
            OnUiThread(Sub()
                           ' what a fresh BISUP process starts with (cCom's shared settings objects, no pooled connections)
                           System.Data.SqlClient.SqlConnection.ClearAllPools()
                           ' The shared globals are reset before Start, and the unique database
                           ' names are set so the pages use them instead of the defaults that
                           ' Dispose puts back.
                           clsETL = New cETL()
                           clsIni = New cIni()
                           gDWH_DBName = DWH
                           gCyrefen_DBName = Cyrefen
                           gOLAP_DBName = OLAP
                           ' Message boxes are modal, but a Windows Forms timer still ticks inside
                           ' their message loop, so every 200 ms AnswerBoxes can close a box that
                           ' would otherwise block the run.
                           Dim answer As New System.Windows.Forms.Timer With {.Interval = 200}
                           AddHandler answer.Tick, Sub() AnswerBoxes()
                           answer.Start()
                           Try
                               RunPages(plan, mode)
                           Finally
                               ' Finally stops the timer even when an assertion in RunPages
                               ' throws.
                               answer.Dispose()
                           End Try
                       End Sub)
        End Sub

        Private Sub RunPages(ByVal plan As String, ByVal mode As String)
            ' The install folder is passed with a trailing backslash.
            Start(mode, plan, InstallDir & "\")
            ' This is a text comparison, so "1", "2" and "3" fill the target folder on the first
            ' page, while "4" and "5" do not.
            If mode < "4" Then CurrentPage().Controls.Find("txtTKPath", True)(0).Text = Target
            Dim page As Form = CurrentPage()
            While TypeOf page IsNot frmInstallation
                If TypeOf page Is frmSql Then
                    DirectCast(page.Controls.Find("cmbAuthentication", True)(0), ComboBox).SelectedIndex = 0
                    page.Controls.Find("cmbServerName", True)(0).Text = Environment.MachineName
                    page.Controls.Find("txtUser", True)(0).Text = "sa"
                    ' Only the first SQL page gets the TK name; the other SQL pages keep the
                    ' database names already set.
                    If gcurInd = lstForms.FindIndex(Function(f) TypeOf f Is frmSql) Then page.Controls.Find("cmbDatabase", True)(0).Text = TK
                End If
                If TypeOf page Is frmIIS Then DirectCast(page.Controls.Find("cmbModeIIS", True)(0), ComboBox).SelectedIndex = IisMode
                Click(page, "btnNext")
                ' If Next leaves the same page current, a check on the page stopped it; the
                ' collected box texts say why.
                Assert.True(page IsNot CurrentPage(), page.Name & " did not go on: " & String.Join(" | ", Boxes))
                page = CurrentPage()
            End While
            ' Once the installation page is reached, gCancelStart is the end signal, polled for up
            ' to five minutes.
            Dim until As Date = Now.AddMinutes(5)
            While Not gCancelStart AndAlso Now < until
                ' DoEvents keeps the installation page and the answering timer running between 20
                ' ms sleeps.
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
            Assert.True(gCancelStart, "the installation did not end")
        End Sub

        ''' <summary>The installer's log (in the install folder's Log folder).</summary>
        Public Function Log() As String
            ' Every file in the Log folder is read and joined with line feeds into one text.
            Return String.Join(vbLf, Directory.GetFiles(Path.Combine(InstallDir, gLog_SDir)).Select(Function(f) File.ReadAllText(f)))
        End Function

        ''' <summary>
        ''' Answers every message box with No (OK when it has no No), keeping its text; the question
        ''' whether to install over a database that exists is answered Yes, as for a reinstallation.
        ''' </summary>
        Private Sub AnswerBoxes()
            ' ToList copies the open forms first, because answering a box closes it and changes
            ' OpenForms.
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                    ' The box text comes from a private field read by reflection, or from the
                    ' window caption when the field is not there.
                    Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    Dim shown As String = If(text Is Nothing, f.Text, CStr(text.GetValue(f)))
                    If shown.Contains("quite exists") Then
                        ' This answer is not added to Boxes, so a reinstallation can still end
                        ' with no boxes.
                        f.DialogResult = DialogResult.Yes
                        Continue For
                    End If
                    Boxes.Add(shown)
                    ' Setting DialogResult closes the modal box: No when it has a No button,
                    ' otherwise OK.
                    f.DialogResult = If(f.Controls.OfType(Of Button)().Any(Function(b) b.DialogResult = DialogResult.No), DialogResult.No, DialogResult.OK)
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' These are the default names the shared globals had before Run changed them.
            gDWH_DBName = "TimeKeeperBI_DWH"
            gCyrefen_DBName = "TIMEKEEPER_ANALYTICS"
            gOLAP_DBName = "TimeKeeperBI_UDM"
            For Each v In saved
                Environment.SetEnvironmentVariable(v.Key, v.Value)
            Next
            Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Microsoft\InetStp")
                ' DeleteValue with False does not throw when the value is already gone.
                If savedIis Is Nothing Then k.DeleteValue("MajorVersion", False) Else k.SetValue("MajorVersion", savedIis)
            End Using
            ' WITH (FORCE) ends any open connections, such as pooled ones left by the installer,
            ' which would otherwise make the drop fail.
            For Each db As String In {TK, DWH, Cyrefen, Cyrefen & "_TEMP", Id & "_media_cyr", Id & "_media_dwh"}
                Psql("postgres", "DROP DATABASE IF EXISTS " & db.ToLower() & " WITH (FORCE)")
            Next
            ' The folder ending in "_back" is the one a backup run (mode "5") creates.
            For Each d As String In {InstallDir, InstallDir & "_back", Target, Catalogs, Path.GetDirectoryName(IisConfig)}
                If Directory.Exists(d) Then Directory.Delete(d, True)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Builds an install folder as the product's media lays it out (the fixed part is
    ''' tests/BISUP.Tests/Media, see its README): scripts, the Cyrefen and DWH databases dumped as
    ''' .bak, the OLAP catalog as .abf, the ETL files (TimeKeeperApp) and the web files (Web/).
    ''' </summary>
    Private Class InstallMedia
        Public Shared Sub Build(ByVal dir As String, ByVal t As Install)
            Dim root As String = RepoRoot()
            Dim media As String = Path.Combine(root, "tests", "BISUP.Tests", "Media")
            CopyDir(Path.Combine(media, "Scripts"), Path.Combine(dir, "Scripts"))
            ' The folder is deleted after the copy, so only this run's media lacks the TK scripts.
            If t.MissingTkScripts Then Directory.Delete(Path.Combine(dir, "Scripts", "Installation", "TK_Scripts"), True)
            If t.FailingDwhScript Then
                ' The GO line ends the statement as a batch, as in the other scripts.
                File.WriteAllText(Path.Combine(dir, "Scripts", "Installation", "DWH_Scripts", "Zz_Broken.sql"), "SELECT no_such_column FROM no_such_table" & vbLf & "GO" & vbLf)
            End If
            ' Cyrefen: a small database dumped as its .bak
            Dim cyr As String = t.Id & "_media_cyr"
            ' Dropping first clears any database of that name left by an earlier Build for the
            ' same Install.
            Psql("postgres", "DROP DATABASE IF EXISTS " & cyr)
            Psql("postgres", "CREATE DATABASE " & cyr)
            Psql(cyr, "CREATE TABLE media_made (made text); INSERT INTO media_made VALUES ('media')")
            Directory.CreateDirectory(Path.Combine(dir, gCyrefen_SDir))
            ' pg_dump -Fc writes a custom-format archive, saved as the .bak named after this run's
            ' Cyrefen database.
            Pg("pg_dump", "-Fc -f """ & Path.Combine(dir, gCyrefen_SDir, t.Cyrefen & ".bak") & """ " & cyr)
            ' DWH: the repository's DWH database with the jobs' procedures
            Dim dwh As String = t.Id & "_media_dwh"
            Psql("postgres", "DROP DATABASE IF EXISTS " & dwh)
            Psql("postgres", "CREATE DATABASE " & dwh)
            ' ON_ERROR_STOP gives psql a nonzero exit on the first failing statement, and Pg then
            ' throws; the two files run in order, dwh.sql first.
            Pg("psql", "-q -v ON_ERROR_STOP=1 -d " & dwh & " -f """ & Path.Combine(root, "Database", "dwh", "dwh.sql") & """ -f """ & Path.Combine(media, "DWH_Jobs.sql") & """")
            Directory.CreateDirectory(Path.Combine(dir, "DWH", "DWH_ENGLISH"))
            Pg("pg_dump", "-Fc -f """ & Path.Combine(dir, "DWH", "DWH_ENGLISH", t.DWH & ".bak") & """ " & dwh)
            ' OLAP: a catalog of the Analysis Services stand-in, its data source on another server
            Directory.CreateDirectory(Path.Combine(dir, "OLAP", "OLAP_2005"))
            Dim cube As New XmlDocument()
            cube.Load(Path.Combine(root, "stubs", "AnalysisServices", "sample", "Sales.xml"))
            ' BUILDSERVER differs from this machine's name, so the first test can show the
            ' installer rewrote the data source.
            DirectCast(cube.SelectSingleNode("//DataSource"), XmlElement).SetAttribute("ConnectionString", "Provider=SQLOLEDB.1;Data Source=BUILDSERVER;Initial Catalog=TimeKeeperBI_DWH")
            ' The XML catalog is saved under the .abf name that the media layout uses.
            cube.Save(Path.Combine(dir, "OLAP", "OLAP_2005", t.OLAP & ".abf"))
            ' ETL: TimeKeeperApp, named as the installer looks for its configuration
            Dim etl As String = Path.Combine(dir, "ETL", "ETL_2008", "ETL", "Debug")
            Dim app As String = Path.Combine(root, "TimeKeeperApp", "bin", "Debug", "net48")
            Directory.CreateDirectory(etl)
            For Each f As String In Directory.GetFiles(app)
                ' Replace is case-sensitive and changes only the exact "TimeKeeperApp" part, so
                ' TimeKeeperApp.exe.config becomes TimekeeperApp.exe.config.
                File.Copy(f, Path.Combine(etl, Path.GetFileName(f).Replace("TimeKeeperApp", "TimekeeperApp")))
            Next
            ' the web site
            CopyDir(Path.Combine(root, "Web"), Path.Combine(dir, "Web", "Cyrefen"), "obj")
        End Sub

        ''' <summary>
        ''' The skip names apply only to the top folder, because the recursive call passes none:
        ''' Web/obj is skipped, but an obj folder deeper down is copied.
        ''' </summary>
        Private Shared Sub CopyDir(ByVal from As String, ByVal [to] As String, ByVal ParamArray skip As String())
            Directory.CreateDirectory([to])
            For Each f As String In Directory.GetFiles(from)
                File.Copy(f, Path.Combine([to], Path.GetFileName(f)))
            Next
            For Each d As String In Directory.GetDirectories(from)
                If Not skip.Contains(Path.GetFileName(d)) Then CopyDir(d, Path.Combine([to], Path.GetFileName(d)))
            Next
        End Sub
    End Class

    Private Shared Function RepoRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test's base directory until a folder holds the solution file.
        While Not File.Exists(Path.Combine(d, "MIVERIX.slnx"))
            ' TrimEnd removes a trailing separator first, so GetDirectoryName returns the parent:
            ' "/a/b/" becomes "/a/b", then "/a".
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return d
    End Function

    ''' <summary>psql -Atc on a database, with the PostgreSQL login the SQL Server stand-in uses.</summary>
    Private Shared Function Psql(ByVal db As String, ByVal sql As String) As String
        ' -A and -t print only the bare value, such as 8.09, and the name is lower-cased as for
        ' the unquoted names the tests create.
        Return Pg("psql", "-qAt -v ON_ERROR_STOP=1 -d " & db.ToLower() & " -c """ & sql & """")
    End Function

    Private Shared Function Pg(ByVal program As String, ByVal args As String) As String
        Dim psi As New ProcessStartInfo(program, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each v In {"PGHOST=127.0.0.1", "PGPORT=5432", "PGUSER=postgres", "PGPASSWORD=postgres"}
            Dim kv = v.Split("="c)
            ' A PG variable already set in this process wins; otherwise the default after "=" is
            ' used.
            psi.EnvironmentVariables(kv(0)) = If(Environment.GetEnvironmentVariable(kv(0)), kv(1))
        Next
        Using p = Process.Start(psi)
            ' Standard output is read asynchronously while standard error is read to the end, so
            ' neither full pipe can block the child process.
            Dim output = p.StandardOutput.ReadToEndAsync()
            Dim errors As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            ' A nonzero exit becomes an exception carrying the command and its error text, which
            ' fails the calling test.
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(program & " " & args & ": " & errors)
            ' Trim drops the trailing newline, so single values compare directly.
            Return output.Result.Trim()
        End Using
    End Function
End Class
