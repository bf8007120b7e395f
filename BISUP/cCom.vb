' Holds the installer's shared state: the plan strings, install paths and names, the database
' descriptors and the ordered list of wizard pages. Main runs first; it creates the log, checks
' for IIS, registers the four database descriptors and loads settings for non-new installs. It
' then turns the six-character plan strings into the Boolean arrays and fills lstForms with the
' pages for the chosen mode. Move, MoveBy, Skip and Finish step through that page list using
' gcurInd. The two Correct functions later write connection strings from lstSQL into the web and
' ETL configuration files.
Imports System.Xml
Imports Microsoft.Win32.RegistryKey
Public Class cCom
#Region "     Common ini"
    Public Shared clsIni As New cIni 'common object of class cIni
#End Region
    Public Shared clsIIS As iIIS
    Public Shared clsETL As New cETL
    Public Shared clsSQL As New cSQL
    Public Shared clsCopy As New cCopy
    Public Shared clsLog As cLog

    ''' <summary>
    ''' Ordered wizard pages; gcurInd and gStartIndStatus are indexes into this list, so its order
    ''' decides where navigation goes.
    ''' </summary>
    Public Shared lstForms As New List(Of Form) 'list of forms
    Public Shared lstIIS As New List(Of iIIS) 'list of IIS objects
    ''' <summary>
    ''' Main fills this as 0 TK, 1 DWH, 2 Cyrefen, 3 OLAP; CorrectWebConfig and CorrectETLConfig
    ''' read entries 0, 1 and 2 by those positions.
    ''' </summary>
    Public Shared lstSQL As New List(Of cDatabase) 'list of sql instances

    ''' <summary>
    ''' Index in lstForms of the page that is currently shown.
    ''' </summary>
    Public Shared gcurInd As Integer 'index for moving between forms
    ''' <summary>
    ''' Counts the pages added before frmStatus, so it ends up equal to frmStatus's index in
    ''' lstForms; Move("Finish") jumps there.
    ''' </summary>
    Public Shared gStartIndStatus As Integer = 0 'starting index of Status form
    Public Shared gInstallDir As String = "c:\IBrowse\" 'installation directory
    Public Shared gInstall_TDir As String = "c:\TK_BI" 'temp directory for copy
    ''' <summary>
    ''' Each plan string has one '0'/'1' character per component, positions 0 to 5; Main reads
    ''' position 5 and indexes six characters, so shorter strings make Substring throw.
    ''' </summary>
    Public Shared gInstallPlan As String = "111111" 'What is Installed  
    Public Shared gRemovePlan As String = "111111"  'What will be Removed
    Public Shared gUpgradePlan As String = "111111"  'What will be Upgraded 
    Public Shared gModifyPlan As String = "111111" '  What can be Modified
    Public Shared gPresentPlan As String = "111111"  'gInstallPlan OR gModifyPlan
    ''' <summary>
    ''' Six elements (0 to 5), one per plan character; Main fills these from gInstallPlan and then
    ''' widens gaPresentPlan with the components each installed one depends on.
    ''' </summary>
    Public Shared gaPresentPlan(5) As Boolean
    Public Shared gaInstallPlan(5) As Boolean
    Public Shared gaBackupDone(5) As Boolean

    Public Shared gCancel As String = "Do you want to cancel installation" 'askbox text for question "cancel?"
    Public Shared gCancelStart As Boolean = False 'when it is true - loops in subs are stopped
    Public Shared gIniName As String = "Supp_BI.xml" 'name of settings file
    Public Shared gCompletionName As String = "Completion.txt" 'name of completion file
    Public Shared gIsNewInstall As Boolean 'first installation or not
    Public Shared gaChange() As String = {"0", "0", "0", "0", "0"} 'State of Db 0-create new db; 1 - replace db; 
    '2 - upgrade db or run scripts on db; 9999 - no db
    Public Shared gTitle As String = "BI Installation" 'title of application Process
    Public Shared gSubTitle As String = "BI" 'subtitle of application Process
    Public Shared gVer As String = "ver. 1.5" 'version of application Process
    Public Shared gTKSqlVer As String = "IBrowse 8.09 14/05/2009" 'version of Tkshare2007.sql script 
    Public Shared gTKSqlVerBefore As String = "" 'version before upgrade of Tkshare2007.sql script
    Public Shared gTKVer As String = "" 'version of TiekeeperApp.exe
    Public Shared gTKUpd_date As String = "" 'version of TiekeeperApp.exe desc
    Public Shared gModeInstallation As String = "1" 'new Installation or UPGRADE installed version
    Public Shared gModeInstallationTitle As String = "" 'new Installation or UPGRADE installed version
    Public Shared gLog_SDir As String = "Log" 'subdirectory for log files
    Public Shared gDB_SDir As String = "DB" 'subdirectory for db
    Public Shared gDealers_SDir As String = "Dealers" 'subdirectory for dealers
    Public Shared gWorkStation_SDir As String = "WorkStation" 'subdirectory for WorkStation

    Public Shared gDBSourceBackup As String = "SQLDATASET"
    Public Shared gDBSource As String = "TimeKeeper_TM"
    Public Shared gDBFirst As String = "TKSQL" 'first dbname at install
    Public Shared gDBSourcePath As String = ""
    Public Shared gDBTargetPath As String = ""
    Public Shared gCodeDealer As String = "" ' Code of choosing Dealer
    Public Shared gDB_Back_TDir As String = "DB_Back" 'subdirectory for db backup

    Public Shared gETL_SDir As String = "ETL" 'subdirectory for ETL files
    Public Shared gDWH_SDir As String = "DWH" 'subdirectory for DWH files
    Public Shared gCyrefen_SDir As String = "Cyrefen" 'subdirectory for Cyrefen files
    Public Shared gOLAP_SDir As String = "OLAP" 'subdirectory for OLAP files
    Public Shared gDWH_Job_SDir As String = "Scripts\Installation\DWH_Jobs" 'subdirectory for DWH_Jobs files
    Public Shared gDWH_Script_First_SDir As String = "Scripts\Installation\DWH_Scripts" 'subdirectory for DWH first install SQL script files
    Public Shared gTK_Script_First_SDir As String = "Scripts\Installation\TK_Scripts" 'subdirectory for TK first install SQL script files
    Public Shared gTK_Script_Upgrade_SDir As String = "Scripts\Upgrade\TK_Scripts" 'subdirectory for TK_Scripts_Upgrade files
    Public Shared gCyrefen_Script_Upgrade_SDir As String = "Scripts\Upgrade\Cyrefen_Scripts" 'subdirectory for Cyrefen_Scripts_Upgrade files
    Public Shared gWeb_SDir As String = "Web\Cyrefen" 'subdirectory for TimeKepperWeb files
    Public Shared gBinaryDLL As String = "BinaryImpl001.dll"

    Public Shared gDWH_DBName As String = "TimeKeeperBI_DWH" 'name of TimeKeeperDWHdb database
    Public Shared gCyrefen_DBName As String = "TIMEKEEPER_ANALYTICS" ' 'name of database TIMEKEEPER ANALYTICS
    Public Shared gCyrefen_WebName As String = "TIMEKEEPER_ANALYTICS"  'name of web site TIMEKEEPER ANALYTICS
    Public Shared gOLAP_DBName As String = "TimeKeeperBI_UDM" 'name of database TimeKeeperBI_UDM (OLAP)

    Public Shared gIsTKSqlInstall As Boolean = True 'Install database?
    Public Shared gIsSqlInstall As Boolean = True 'Install Sql Server?

    Public Shared gIsIIS7 As Boolean = False 'Is IIS 7 or later?
    Public Shared gIsIIS As Boolean 'Install IIS?

    Public Shared Sub Main(ByVal pgb As ProgressBar)
        ' The log is created before anything else, because IsIIS7 writes to clsLog when it fails.
        clsLog = New cLog("BI_Install", gInstallDir & gLog_SDir)
        ' gIsIIS tells whether IIS is present at all; gIsIIS7 is filled by reference with whether
        ' its major version is 7 or higher.
        gIsIIS = IsIIS7(gIsIIS7)

        Dim objSql As cDatabase
        Dim sCurrStep As String
        Dim i1 As Integer
        'Adding forms into list for first start
        If (gModeInstallation <> 5) Then
            clsLog.WriteTitle(gTitle & " " & gModeInstallationTitle & " " & Date.Now.ToString("dd/MM/yyyy HH:mm:ss"))
            clsLog.Write("InstallPlan = " & gInstallPlan)
        End If

        sCurrStep = ""
        Dim sCurr As String = ""
        ' The IIS helper type depends on the version found above.
        If gIsIIS7 Then clsIIS = New cIIS7() Else clsIIS = New cIIS()
        ' Registration order sets each descriptor's position in lstSQL, and the config writers
        ' depend on those positions; the fourth entry is a cOLAP held through the same cDatabase
        ' list.
        objSql = New cSQL()
        objSql.Title = "Database TK"
        objSql.Index = 0
        objSql.Mark = "TK"
        lstSQL.Add(objSql)
        objSql = New cSQL()
        objSql.Title = "Database DWH"
        objSql.Index = 1
        objSql.Mark = "DWH"
        lstSQL.Add(objSql)
        objSql = New cSQL()
        objSql.Title = "Database Cyrefen"
        objSql.Index = 2
        objSql.Mark = "Cyrefen"
        lstSQL.Add(objSql)
        objSql = New cOLAP()
        objSql.Title = "Database OLAP"
        objSql.Index = 3
        objSql.Mark = "OLAP"
        lstSQL.Add(objSql)

        pgb.Value = 0
        pgb.Refresh()
        ' Saved settings are loaded only for an existing install, after lstSQL is populated and
        ' before the plan strings are interpreted below.
        If Not gIsNewInstall AndAlso clsIni.LoadIni() Then clsIni.ReadIni()
        'modify presentation of plan
        Dim sStep As String, curInd As Integer
        ' Mode 2 compares installed and wanted components position by position: "10" means remove,
        ' "01" means add (upgrade), and "00" or "11" means no change. Example: install "110000"
        ' and modify "011000" give remove "100000", upgrade "001000", and the install plan becomes
        ' "001000". Characters other than '0'/'1' match no case and append nothing, which shortens
        ' both plans.
        If gModeInstallation = "2" Then
            gRemovePlan = ""
            gUpgradePlan = ""

            For curInd = 0 To gModifyPlan.Length - 1
                sStep = gInstallPlan.Substring(curInd, 1) & gModifyPlan.Substring(curInd, 1)
                Select Case sStep
                    Case "10"
                        gRemovePlan &= "1"
                        gUpgradePlan &= "0"
                    Case "01"
                        gRemovePlan &= "0"
                        gUpgradePlan &= "1"
                    Case "00", "11"
                        gRemovePlan &= "0"
                        gUpgradePlan &= "0"
                End Select
            Next
            gInstallPlan = gUpgradePlan
            ' After this, the computed additions are treated as a new installation.
            gIsNewInstall = True
        End If
        ' Mode 4 removes everything that is currently in the install plan.
        If gModeInstallation = "4" Then
            gRemovePlan = gInstallPlan
        End If
        ' Mode 3 upgrades everything that is currently in the install plan.
        If gModeInstallation = "3" Then
            gUpgradePlan = gInstallPlan
        End If
        ' Component 5 needs IIS; when IIS is missing the app exits instead of building any pages.
        If gInstallPlan.Substring(5, 1) = "1" AndAlso gIsIIS = False Then
            MessageBox.Show("IIS is not installed", gTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Application.Exit()
        Else

            For i1 = 0 To 5
                If gInstallPlan.Substring(i1, 1) = "1" Then
                    gaPresentPlan(i1) = True
                    gaInstallPlan(i1) = True
                Else
                    gaPresentPlan(i1) = False
                    gaInstallPlan(i1) = False
                End If
            Next
            ' Installing a component also presents the pages of the components it relies on: 3
            ' brings 0 and 1, 1 brings 3, 4 brings 0, and 5 brings 0, 1 and 2. Example: install
            ' plan "000001" gives a present plan of "111001".
            If gaInstallPlan(3) Then
                gaPresentPlan(1) = True
                gaPresentPlan(0) = True
            End If
            If gaInstallPlan(1) Then
                gaPresentPlan(3) = True
            End If
            If gaInstallPlan(4) Then
                gaPresentPlan(0) = True
            End If
            If gaInstallPlan(5) Then
                gaPresentPlan(2) = True
                gaPresentPlan(0) = True
                gaPresentPlan(1) = True
            End If
            gPresentPlan = ""
            For i1 = 0 To 5
                If gaPresentPlan(i1) Then
                    gPresentPlan &= "1"
                Else
                    gPresentPlan &= "0"
                End If
            Next
            If gIsNewInstall Then

            End If
            ' Modes 1–3 build the full wizard: the first ETL page, an optional second ETL page,
            ' then SQL, OLAP and IIS pages as presented, then Status and Installation. Every page
            ' before Status increments gStartIndStatus.
            If gModeInstallation = "1" Or gModeInstallation = "2" Or gModeInstallation = "3" Then
                pgb.Value = 10
                pgb.Refresh()
                ' The first ETL page is always added and counted, regardless of the plan.
                lstForms.Add(New frmETL(0))
                gStartIndStatus += 1
                pgb.Value = 10
                pgb.Refresh()
                If gaPresentPlan(4) Then
                    lstForms.Add(New frmETL(1))
                    clsETL.SourcePath = gInstallDir & gETL_SDir
                    gStartIndStatus += 1
                End If
                pgb.Value = 20
                pgb.Refresh()
                ' Positions 0 to 2 each get their own frmSql page, constructed with that position.
                For i1 = 0 To 2
                    If gaPresentPlan(i1) Then
                        lstForms.Add(New frmSql(i1))
                        gStartIndStatus += 1
                    End If

                Next
                pgb.Value = 30
                pgb.Refresh()
                If gaPresentPlan(3) Then
                    ' OLAP, IIS, Status and Installation use the My.Forms default instances, while
                    ' the ETL and SQL pages are new objects.
                    lstForms.Add(My.Forms.frmOlap)
                    gStartIndStatus += 1
                End If
                pgb.Value = 50
                pgb.Refresh()
                If gaPresentPlan(5) Then
                    lstForms.Add(My.Forms.frmIIS)
                    gStartIndStatus += 1
                End If
                pgb.Value = 60
                pgb.Refresh()
                lstForms.Add(My.Forms.frmStatus)
                pgb.Value = 80
                pgb.Refresh()
                lstForms.Add(My.Forms.frmInstallation)
            End If
            ' Modes 4 and 5 show only the installation page.
            If gModeInstallation = "4" Or gModeInstallation = "5" Then
                pgb.Value = 80
                pgb.Refresh()
                lstForms.Add(My.Forms.frmInstallation)
            End If
            pgb.Value = 100
            pgb.Refresh()
            ' The wizard starts on the first page in the list.
            gcurInd = 0
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the page list from scratch and resets the Status index, so the invariant that
    ''' gStartIndStatus equals frmStatus's position holds again. It reads gInstallPlan directly:
    ''' position 0 adds the ETL page, and position 1 or 2 adds a single SQL page.
    ''' </summary>
    Public Shared Sub MainUpgrade()
        lstForms.Clear()
        gStartIndStatus = 0

        If gInstallPlan.Substring(0, 1) = "1" Then
            lstForms.Add(My.Forms.frmETL)
            gStartIndStatus += 1
        End If
        If gInstallPlan.Substring(1, 1) = "1" Or gInstallPlan.Substring(2, 1) = "1" Then
            lstForms.Add(My.Forms.frmSql)
            gStartIndStatus += 1
        End If
        lstForms.Add(My.Forms.frmStatus)
        lstForms.Add(My.Forms.frmInstallation)
        gcurInd = 0
    End Sub
    ''' <summary>
    ''' Any value other than "Finish" or "Next" moves back one page. The index is not range-checked,
    ''' so moving past either end of lstForms raises ArgumentOutOfRangeException when the list is
    ''' indexed. The new page is shown before the old one is hidden.
    ''' </summary>
    Public Shared Sub Move(ByVal sMove As String)
        Dim lCurInd As Integer = gcurInd
        If sMove = "Finish" Then
            gcurInd = gStartIndStatus
        Else
            If sMove = "Next" Then
                gcurInd += 1
            Else
                gcurInd -= 1
            End If
        End If
        lstForms(gcurInd).Show()
        lstForms(lCurInd).Hide()
    End Sub
    ''' <summary>
    ''' Jumps by a signed offset, for example -2 to go back two pages, using the same show-then-hide
    ''' order and the same lack of range check as Move.
    ''' </summary>
    Public Shared Sub MoveBy(ByVal iMove As Integer)
        Dim lCurInd As Integer = gcurInd
        gcurInd += iMove

        lstForms(gcurInd).Show()
        lstForms(lCurInd).Hide()
    End Sub
    ''' <summary>
    ''' Clears one component from the install plan and then advances. Skipping 2 also clears 4, so
    ''' "111111" becomes "110101", while Skip(3) gives "111011".
    ''' </summary>
    Public Shared Sub Skip(ByVal iPlan As Integer)
        Dim sPlan As New System.Text.StringBuilder(gInstallPlan)
        If iPlan = 2 Then
            sPlan(2) = "0"c
            sPlan(4) = "0"c
        Else
            sPlan(iPlan) = "0"c
        End If
        gInstallPlan = sPlan.ToString
        Move("Next")
    End Sub
    Public Shared Sub Finish(ByVal iPlan As Integer)
        Move("Finish")
    End Sub
    ''' <summary>
    ''' The flag is set before exiting so that loops checking gCancelStart stop. The cancellation is
    ''' logged and written to the completion file first.
    ''' </summary>
    Public Shared Sub CancelClick()
        gCancelStart = True
        clsLog.WriteTitle(gTitle & " canceled")
        clsIni.WriteCompletion(True)
        Application.Exit()

    End Sub

    ''' <summary>
    ''' Returns False when the InetStp key is absent or reading it fails, and True otherwise.
    ''' bIsIIS7 is set only on success: MajorVersion 10 sets it True, 6 sets it False. A missing
    ''' MajorVersion value defaults to 0, so bIsIIS7 becomes False.
    ''' </summary>
    Public Shared Function IsIIS7(ByRef bIsIIS7 As Boolean) As Boolean
        Try
            Dim is64BitOperatingSystem As Boolean = False
            Dim IIS_MajorVersion As Double
            Dim key2 As Microsoft.Win32.RegistryKey
            Const sKey As String = "Software\Microsoft\InetStp"
            Dim k As Microsoft.Win32.RegistryKey
            k = My.Computer.Registry.LocalMachine.OpenSubKey(sKey, False)
            If (k Is Nothing) Then
                Return False
            End If
            IIS_MajorVersion = CDbl(k.GetValue("MajorVersion", 0))

            If IIS_MajorVersion >= 7 Then
                bIsIIS7 = True
            Else
                bIsIIS7 = False
            End If

            Return True
        Catch ex As Exception
            clsLog.Write("Is64BitVersion " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the Cyrefen connection string (lstSQL(2)) into the appSettings entry keyed
    ''' ConnectionString, and the TK one (lstSQL(0)) into LavieDB. Keys are matched without regard
    ''' to case. Returns True when at least one value was set, and False for a missing file or any
    ''' exception.
    ''' </summary>
    Public Shared Function CorrectWebConfig() As Boolean
        'correct web.config on IBrowse connection_string and DB name
        Dim curXmlDoc As New System.Xml.XmlDocument, curAt As XmlAttribute, sqlCyrefen, sqlTK As cSQL
        Dim IsWrite As Boolean = False
        Try
            Dim sWeb As String = clsIIS.VD_Path & "\web.config"
            If Not System.IO.File.Exists(sWeb) Then
                clsLog.Write("error CorrectWebConfig : File " & sWeb & " does not exist")
                Return False
            End If
            ' Positional lookups into lstSQL: entry 2 is Cyrefen and entry 0 is TK.
            sqlCyrefen = lstSQL(2)
            sqlTK = lstSQL(0)

            curXmlDoc.Load(sWeb)
            ' "*" selects the document's root element, so only a root named configuration is
            ' walked.
            Dim cxmlnodelist As Xml.XmlNodeList = curXmlDoc.SelectNodes("*")
            If cxmlnodelist Is Nothing Then
            Else
                For Each cxml As XmlNode In cxmlnodelist
                    If cxml.Name = "configuration" Then
                        For Each xnn As XmlNode In cxml.ChildNodes
                            If xnn.Name = "appSettings" Then
                                For Each xn As XmlNode In xnn.ChildNodes
                                    If xn.Name = "add" Then
                                        ' An add element without a key attribute causes a
                                        ' NullReferenceException here; the Catch then returns
                                        ' False, and the file is not saved.
                                        If xn.Attributes("key").Value.ToLower = "ConnectionString".ToLower Then
                                            curAt = xn.Attributes("value")
                                            If Not curAt Is Nothing Then
                                                ' Every case-sensitive occurrence of "Database" is
                                                ' renamed. For example, "Server=s;Database=X"
                                                ' becomes "Server=s;Initial Catalog=X".
                                                curAt.Value = sqlCyrefen.ConnectionString.Replace("Database", "Initial Catalog")
                                                IsWrite = True
                                            End If
                                        ElseIf xn.Attributes("key").Value.ToLower = "LavieDB".ToLower Then
                                            curAt = xn.Attributes("value")
                                            If Not curAt Is Nothing Then
                                                curAt.Value = sqlTK.ConnectionString.Replace("Database", "Initial Catalog")
                                                IsWrite = True
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                ' The document is saved even when no key matched, in which case the function
                ' returns False.
                curXmlDoc.Save(sWeb)
            End If

            Return IsWrite

        Catch ex As Exception
            clsLog.Write("CorrectWebConfig " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks configuration/userSettings/TimeKeeperApp.My.MySettings and finds the setting named
    ''' Rep_ConnectionString. It writes the DWH connection string (lstSQL(1)) into that setting's
    ''' value element and returns True only if a value element was written.
    ''' </summary>
    Public Shared Function CorrectETLConfig() As Boolean
        'correct TimekeeperApp.exe.config connection string
        Dim curXmlDoc As New System.Xml.XmlDocument, curAt As XmlAttribute, sqlDWH As cSQL
        Dim IsWrite As Boolean = False
        Try
            ' The config is expected in the Debug subfolder under the ETL path.
            Dim sWeb As String = clsETL.Path & "\Debug\TimekeeperApp.exe.config"
            If Not System.IO.File.Exists(sWeb) Then
                clsLog.Write("error CorrectETLConfig : File " & sWeb & " does not exist")
                Return False
            End If
            sqlDWH = lstSQL(1)
            curXmlDoc.Load(sWeb)
            Dim cxmlnodelist As Xml.XmlNodeList = curXmlDoc.SelectNodes("*")
            If cxmlnodelist Is Nothing Then
            Else
                For Each cxml As XmlNode In cxmlnodelist
                    If cxml.Name = "configuration" Then
                        For Each xnn As XmlNode In cxml.ChildNodes
                            If xnn.Name = "userSettings" Then
                                For Each xn As XmlNode In xnn.ChildNodes
                                    If xn.Name = "TimeKeeperApp.My.MySettings" Then
                                        For Each xn2 As XmlNode In xn.ChildNodes
                                            If xn2.Name = "setting" Then
                                                curAt = xn2.Attributes("name")
                                                If Not curAt Is Nothing AndAlso curAt.Value = "Rep_ConnectionString" Then
                                                    For Each xn1 As XmlNode In xn2.ChildNodes
                                                        If xn1.Name = "value" Then
                                                            ' The text is replaced as in CorrectWebConfig:
                                                            ' "Database" becomes "Initial Catalog" wherever it
                                                            ' appears.
                                                            xn1.InnerText = sqlDWH.ConnectionString.Replace("Database", "Initial Catalog")
                                                            IsWrite = True
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                ' As in CorrectWebConfig, the file is rewritten even when nothing matched, and any
                ' exception returns False without saving.
                curXmlDoc.Save(sWeb)
            End If

            Return IsWrite

        Catch ex As Exception
            clsLog.Write("CorrectWebConfig " & ex.Message)
            Return False
        End Try
    End Function

End Class
