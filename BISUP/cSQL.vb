Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading

''' <summary>
''' Wraps one SQL Server instance for the installer. It uses SMO for backup, restore, create and
''' drop, ADO.NET for running script files, readers and writers for two INI files, and a hex
''' encoding for the stored login. The SMO methods need ConnectSqlServer to have set
''' m_ServerConnection and m_Server first. Backup, Restore and DropDataBase disconnect when done,
''' and the next call reconnects.
''' </summary>
Public Class cSQL
    Inherits cDatabase
    ''' <summary>
    ''' Created by ConnectSqlServer. Backup, Restore and DropDataBase open it when it is closed and
    ''' disconnect it in their Finally blocks.
    ''' </summary>
    Private m_ServerConnection As ServerConnection
    ''' <summary>
    ''' SMO server object bound to m_ServerConnection. fillDataBase, IsDBExist, CreateDataBase and
    ''' the two path getters read it directly, so ConnectSqlServer must have run before them.
    ''' </summary>
    Private m_Server As Server
    ''' <summary>
    ''' Installer object set at the start of Backup and Restore. The SMO event handlers get no such
    ''' argument, so they report progress and errors through this field.
    ''' </summary>
    Private m_clsInstall As cInstall
    ''' <summary>
    ''' Progress text shown by the event handlers. Each Backup or Restore resets it, and the
    ''' Complete handler extends it with " complete" and possibly " with errors".
    ''' </summary>
    Private m_sMsg As String
    ''' <summary>
    ''' Result returned by Backup and Restore. It is set True before the SMO call and cleared to
    ''' False by a Complete handler that sees an error number with a message.
    ''' </summary>
    Private m_isErr As Boolean
    ''' <summary>
    ''' Four stage flags read by Rollback. Bit 0 means the existing database was backed up, bit 1
    ''' that the database was restored, bit 2 that the scripts ran, and bit 3 that a _TEMP copy was
    ''' restored.
    ''' </summary>
    Private m_bitStage As BitArray
#Region "Const"
    Private Const USER_NAME_IND = 0
    Private Const PASSWORD_IND = 1
#End Region
#Region "Variables"

    ''' <summary>
    ''' Connection and command shared by TestConnSql, ExecSql, ExecSqlStr and UpdateVersion_TkSql.
    ''' Each opens the connection and closes it in Finally, so these calls must not overlap.
    ''' </summary>
    Private _cn As New System.Data.SqlClient.SqlConnection
    Private _cm As New System.Data.SqlClient.SqlCommand
    ''' <summary>
    ''' Built by CreateConnString. Anything using _cn needs it rebuilt first so it matches the
    ''' current ServerName, Database and credentials.
    ''' </summary>
    Private _ConnStr As String

    ''' <summary>
    ''' Keys that CreateINI writes itself. ExistsInLine uses them to drop old copies of these lines
    ''' from an existing file.
    ''' </summary>
    Private _aIBKey() As String = _
    {"Data_Source", "AUTH_MODE", "SQL_PARAM", "DATABASE", "DATA_PATH", "LANGUAGE", "DATA_BASE_TYPE"}

#End Region

    ''' <summary>
    ''' Enumerates SQL Server instances visible on the network through SMO. The first column becomes
    ''' the primary key, so a caller can look up a row by instance name with Rows.Find. On failure
    ''' sErr gets the exception text and Nothing is returned.
    ''' </summary>
    Public Function fillSqlServers(ByRef sErr As Object) As DataTable
        Dim dtSqlServers As DataTable = Nothing

        Try
            dtSqlServers = SmoApplication.EnumAvailableSqlServers
            dtSqlServers.PrimaryKey = New DataColumn() {dtSqlServers.Columns(0)}
        Catch ex As Exception
            sErr = ex.ToString
        End Try

        Return dtSqlServers
    End Function

    ''' <summary>
    ''' Lists the user databases of the connected server as a one-column "Name" table, skipping
    ''' system databases. An exception stops the loop; the table built so far is returned and sErr
    ''' is set.
    ''' </summary>
    Public Function fillDataBase(ByRef sErr As Object) As DataTable
        Dim dt As New DataTable
        Try
            Dim column As DataColumn
            Dim row As DataRow
            column = New DataColumn("Name" _
            , Type.GetType("System.String"))

            dt.Columns.Add(column)

            For Each db As Database In m_Server.Databases
                If db.IsSystemObject = False Then
                    row = dt.NewRow
                    row.Item(0) = db.Name
                    dt.Rows.Add(row)
                End If
            Next
        Catch ex As Exception
            sErr = ex.ToString
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Builds an OLE DB style string, with Provider and Initial Catalog, unlike the SqlClient form
    ''' from CreateConnString. Authentication "1" selects integrated security; any other value puts
    ''' UserName and Password into the string. Example: server S, database D and Windows auth give
    ''' "...Integrated Security=SSPI;Data Source=S;Initial Catalog=D;".
    ''' </summary>
    Public Function ConnectionStringBI() As String
        Dim sConnStr As String

        If Authentication = "1" Then
            'Window Auth
            sConnStr = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Data Source=" & _
                        ServerName & ";"
        Else
            sConnStr = "Provider=SQLOLEDB.1;Persist Security Info=False;User ID=" & _
                                    UserName & ";pwd=" & Password & _
                                    ";Data Source=" & ServerName & ";"
        End If

        sConnStr += "Initial Catalog=" & Database & ";"

        Return sConnStr

    End Function

    ''' <summary>
    ''' Rebuilds _ConnStr on every call so the result reflects the current properties, then returns
    ''' it.
    ''' </summary>
    Public Function ConnectionString() As String
        CreateConnString()
        Return _ConnStr
    End Function

    ''' <summary>
    ''' SqlClient form of the connection string, stored in _ConnStr for _cn. The rule matches
    ''' ConnectionStringBI: only "1" means Windows authentication.
    ''' </summary>
    Private Sub CreateConnString()
        If Authentication = "1" Then
            'Window Auth
            _ConnStr = "Persist Security Info=False;Integrated Security=SSPI;Data Source=" & _
                        ServerName & ";"
        Else
            _ConnStr = "Persist Security Info=False;User ID=" & _
                                UserName & ";pwd=" & Password & _
                                ";Data Source=" & ServerName & ";"

        End If

        _ConnStr += "Database=" & Database & ";"
    End Sub

    ''' <summary>
    ''' Restores a .bak file over databaseName through SMO, replacing any existing database. With
    ''' isRelocate the data and log files are moved into DataPath. Early checks and exceptions
    ''' return False with the reason in clsInstall.ErrMsg; otherwise the result is m_isErr, which
    ''' the Complete handler may clear.
    ''' </summary>
    Public Overloads Function Restore(ByRef clsInstall As cInstall, _
                                      ByVal databaseName As String, _
                                      ByVal backupFilename As String, Optional ByVal isRelocate As Boolean = True) As Boolean
        m_clsInstall = clsInstall
        m_sMsg = "Restore database " & databaseName
        cCom.clsLog.Write("Restore database " & databaseName & " from " & backupFilename)

        Dim db As Database
        Dim dbPath As String = DataPath
        Dim dt As DataTable
        Dim logicalNameData, logicalNamelog As String
        ' Relocation targets. For example, DataPath "D:\Data" and database "Shop" give
        ' "D:\Data\Shop.mdf" and "D:\Data\Shop_log.ldf".
        Dim newData As String = dbPath + "\" + databaseName + ".mdf"
        Dim newLOG As String = dbPath + "\" + databaseName + "_log.ldf"

        Try
            If Not (File.Exists(backupFilename)) Then
                Dim sMsg As String = "error Restore : File " & backupFilename & " does not exist"
                cCom.clsLog.Write(sMsg)
                m_clsInstall.ErrMsg = sMsg
                Return False
            End If

            ' A previous Backup, Restore or DropDataBase may have disconnected in its Finally
            ' block, so the connection is reopened here.
            If Not (m_ServerConnection.IsOpen) Then
                m_ServerConnection.Connect()
            End If

            db = m_Server.Databases(databaseName)
            If Not (db Is Nothing) Then
                ' Ends the sessions using the database, because a replacing restore cannot proceed
                ' while other connections hold it.
                m_Server.KillAllProcesses(databaseName)
            End If

            Dim oRestore As New Restore()
            oRestore.Devices.AddDevice(backupFilename, DeviceType.File)
            oRestore.Database = databaseName
            oRestore.ReplaceDatabase = True
            oRestore.PercentCompleteNotification = 10
            If isRelocate Then
                ' Reads the backup's file list to get logical names. Row 0 is taken as the data
                ' file and row 1 as the log, with column 0 holding the logical name. A backup
                ' listing fewer than two files is rejected.
                dt = oRestore.ReadFileList(m_Server)
                If dt.Rows.Count >= 2 Then
                    logicalNameData = CType(dt.Rows(0)(0), String)
                    logicalNamelog = CType(dt.Rows(1)(0), String)
                Else
                    Dim sMsg As String = "error Restore : ReadFileList  "
                    cCom.clsLog.Write(sMsg)
                    m_clsInstall.ErrMsg = sMsg
                    Return False
                End If

                oRestore.RelocateFiles.Add(New RelocateFile(logicalNameData, newData))
                oRestore.RelocateFiles.Add(New RelocateFile(logicalNamelog, newLOG))
            End If
            ' The handlers are attached before SqlRestore so progress and the final message reach
            ' m_clsInstall while the restore runs.
            AddHandler oRestore.PercentComplete, AddressOf restore_PercentComplete
            AddHandler oRestore.Complete, AddressOf restore_Complete


            ' Assumes success. restore_Complete sets it False only for an error number other than
            ' 0 and 3014 that carries a message.
            m_isErr = True
            oRestore.SqlRestore(m_Server)
            ' Refreshes so later lookups by name, such as IsDBExist, see the restored database.
            m_Server.Databases.Refresh()
            m_Server.Refresh()
            Return m_isErr

        Catch ex As Exception
            cCom.clsLog.Write("error Restore : " & ex.Message & vbCrLf & If(ex.InnerException Is Nothing, "", ex.InnerException.Message))
            m_clsInstall.ErrMsg = "error Restore : " & ex.Message
            Return False
        Finally
            ' Each SMO operation leaves the connection closed here. The next one reopens it
            ' through its IsOpen check.
            If Not m_ServerConnection Is Nothing Then
                m_ServerConnection.Disconnect()
            End If
        End Try

    End Function


    ''' <summary>
    ''' SMO raises this every 10 percent, as set by PercentCompleteNotification. The percentage goes
    ''' straight to the installer's progress display together with the current m_sMsg.
    ''' </summary>
    Public Sub restore_PercentComplete(ByVal sender As Object, ByVal e As PercentCompleteEventArgs)
        Dim percent As Integer = e.Percent

        m_clsInstall.SetMsg(m_sMsg, percent)
    End Sub

    ''' <summary>
    ''' Handles the final server message of the restore. Numbers 0 and 3014 count as success. Any
    ''' other number with a non-empty message is logged, copied to ErrMsg and marks failure. Another
    ''' number with an empty message leaves m_isErr as it was. The status is then shown at progress
    ''' 0.
    ''' </summary>
    Public Sub restore_Complete( _
            ByVal sender As Object, _
            ByVal e As ServerMessageEventArgs)

        m_sMsg = m_sMsg & " complete"
        If e.Error.Number <> 3014 And e.Error.Number <> 0 Then
            If e.Error.Message <> "" Then
                cCom.clsLog.Write("error restore_Complete : " & e.Error.Message)
                m_clsInstall.ErrMsg = "error restore_Complete : " & e.Error.Message

                m_isErr = False
                m_sMsg = m_sMsg & " with errors"
            End If
        Else
            m_isErr = True
        End If

        m_clsInstall.SetMsg(m_sMsg, 0)

    End Sub

    ''' <summary>
    ''' Runs the external CompareDB.exe and watches the result file it writes. Returns True only if
    ''' the final stage number read equals the expected one: 11 for a normal source-to-target run, 1
    ''' for the self test. The tool's folder is TKPath when the active plan starts with "1",
    ''' otherwise the workstation subfolder of the install folder.
    ''' </summary>
    Public Function CompareDB(ByRef clsInstall As cInstall, Optional ByVal isCompareSelf As Boolean = False) As Boolean
        Dim sPath As String
        Dim iRes As Integer = 0
        Dim iResOld As Integer = 0
        Dim oProcess As Process
        Dim sServer, sSource, sTarget, sSchema, sScript, sPar As String
        Dim sCollation, sDeltaDir, sDeltaZip As String
        Dim iOk As Integer

        ' Mode "3" uses the upgrade plan and any other mode the install plan. Only the plan's
        ' first character is read below.
        Dim sPlan As String = IIf(cCom.gModeInstallation = "3", cCom.gUpgradePlan, cCom.gInstallPlan)

        If sPlan.Substring(0, 1) = "1" Then
            sPath = cCom.clsSQL.TKPath
        Else
            sPath = cCom.gInstallDir & cCom.gWorkStation_SDir
        End If


        sScript = sPath + "\CompareDB.exe"
        Dim sRes As String = sPath + "\CompDB.txt"

        'Create Delta.zip
        sDeltaDir = cCom.gInstallDir + cCom.gDealers_SDir + "\Delta" + cCom.gCodeDealer + ".zip"
        sDeltaZip = sPath + "\Delta.zip"
        ' A dealer-specific Delta<code>.zip, if present, is copied next to the tool as Delta.zip.
        ' Setting the attributes to Archive alone clears read-only, so the old copy can be deleted
        ' before the copy.
        If File.Exists(sDeltaDir) Then
            If File.Exists(sDeltaZip) Then
                File.SetAttributes(sDeltaZip, FileAttributes.Archive)
                File.Delete(sDeltaZip)
            End If
            File.Copy(sDeltaDir, sDeltaZip)
        End If

        oProcess = New Process

        ' The self test passes this database as source, an empty target ",,," and first parameters
        ' "4,3". The normal run compares gDBSource against Database on the same server with "4,2".
        If isCompareSelf Then 'Test compareDB 
            sSource = ServerName + "," + Database + "," + UserName + "," + Password
            sTarget = ",,,"
            sPar = "4,3"
            iOk = 1
        Else
            sSource = ServerName + "," + cCom.gDBSource + "," + UserName + "," + Password
            sTarget = ServerName + "," + Database + "," + UserName + "," + Password
            sPar = "4,2"
            iOk = 11
        End If
        sSchema = cCom.gTKVer

        sServer = cCom.gCodeDealer

        ' One dealer code gets French_CI_AS; every other code gets the CP1255 collation.
        Select Case sServer
            Case "0017514"
                sCollation = "French_CI_AS"
            Case Else
                sCollation = "SQL_LATIN1_GENERAL_CP1255_CI_AS"
        End Select


        ' Example for a normal run with server S, user u, password p, schema V and dealer code K:
        ' "4,2,S,Src,u,p,S,Db,u,p,V,,K,<collation>". The self test gives
        ' "4,3,S,Db,u,p,,,,V,,K,<collation>".
        sPar += "," & sSource + "," & sTarget + "," & sSchema + ",," + sServer + "," + sCollation


        Try
            If Not (File.Exists(sScript)) Then
                cCom.clsLog.Write("File " + sScript + " does not exist")
                Return False
            End If

            clsInstall.SetMsg("CompareDB started", 0)
            ' A result file left by an earlier run must not be read as this run's result.
            If File.Exists(sRes) Then File.Delete(sRes)

            oProcess.StartInfo.FileName = sScript
            oProcess.StartInfo.Arguments = sPar
            oProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            oProcess.Start()

            ' Polls every 100 ms until the tool exits. While the tool runs, an existing result
            ' file is read to update progress and each stage change is logged. After exit the file
            ' is read once more, so iRes holds the final stage, or 100 if the file is missing and
            ' 101 if it is empty.
            While True
                If oProcess.HasExited Then

                    ReadCompDB(clsInstall, sRes, iRes)
                    Exit While

                Else

                    If File.Exists(sRes) Then
                        ReadCompDB(clsInstall, sRes, iRes)
                        If iRes <> iResOld Then
                            iResOld = iRes
                            cCom.clsLog.Write("CompareDB " & iRes.ToString)
                        End If
                    End If

                End If

                System.Threading.Thread.Sleep(100)
            End While


            ' Any value other than iOk fails, including 0 for an unparsable or out-of-range line.
            If iRes <> iOk Then
                cCom.clsLog.Write("Error CompareDB " & iRes.ToString)
                clsInstall.SetMsg("CompareDB finished with errors", 100)
                Return False
            Else
                clsInstall.SetMsg("CompareDB finished", 100)
                Return True
            End If

        Catch ex As Exception
            cCom.clsLog.Write("CompareDB  : " & ex.Message)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Takes a full database backup into backupFilename through SMO. Initialize overwrites any
    ''' backup sets already in the file, Checksum adds page checksums, and ContinueAfterError keeps
    ''' the backup going after checksum errors. Returns m_isErr as left by backup_Complete, or False
    ''' on exception with the reason in ErrMsg.
    ''' </summary>
    Public Overloads Function Backup(ByRef clsInstall As cInstall, ByVal databaseName As String, ByVal backupFilename As String) As Boolean
        m_clsInstall = clsInstall
        m_sMsg = "Backup database " & databaseName
        cCom.clsLog.Write("Backup database " & databaseName & " to " & backupFilename)

        Try

            If Not (m_ServerConnection.IsOpen) Then
                m_ServerConnection.Connect()
            End If

            Dim db As Database = m_Server.Databases(databaseName)
            Dim oBackup As New Backup()

            oBackup.Action = BackupActionType.Database
            oBackup.Database = databaseName
            oBackup.Devices.Add(New BackupDeviceItem(backupFilename, DeviceType.File))
            oBackup.Initialize = True
            oBackup.Checksum = True
            oBackup.ContinueAfterError = True
            oBackup.Incremental = False
            ' Log truncation option passed to SMO together with the full-database action.
            oBackup.LogTruncation = BackupTruncateLogType.TruncateOnly
            AddHandler oBackup.PercentComplete, AddressOf backup_PercentComplete
            AddHandler oBackup.Complete, AddressOf backup_Complete
            m_isErr = True
            oBackup.SqlBackup(m_Server)

            Return m_isErr

        Catch ex As Exception

            cCom.clsLog.Write("error Backup : " & ex.Message)
            m_clsInstall.ErrMsg = "error Backup : " & ex.Message
            Return False
        Finally

            If Not m_ServerConnection Is Nothing Then
                m_ServerConnection.Disconnect()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Works like restore_PercentComplete: forwards SMO's percentage with the current m_sMsg.
    ''' </summary>
    Public Sub backup_PercentComplete(ByVal sender As Object, ByVal e As PercentCompleteEventArgs)
        Dim percent As Integer = e.Percent
        m_clsInstall.SetMsg(m_sMsg, percent)
    End Sub

    ''' <summary>
    ''' Uses the same rules as restore_Complete. Numbers 0 and 3014 succeed, another number with a
    ''' message fails, and another number with an empty message leaves m_isErr unchanged.
    ''' </summary>
    Public Sub backup_Complete( _
            ByVal sender As Object, _
            ByVal e As ServerMessageEventArgs)
        m_sMsg = m_sMsg & " complete"
        If e.Error.Number <> 3014 And e.Error.Number <> 0 Then
            If e.Error.Message <> "" Then
                cCom.clsLog.Write("error backup_Complete : " & e.Error.Message)
                m_clsInstall.ErrMsg = "error backup_Complete : " & e.Error.Message
                m_isErr = False
                m_sMsg = m_sMsg & " with errors"
            End If
        Else
            m_isErr = True
        End If

        m_clsInstall.SetMsg(m_sMsg, 0)

    End Sub


    ''' <summary>
    ''' Connects with the stored properties. Authentication "1" means Windows login; any other value
    ''' means SQL login with UserName and Password. Returns "" on success or an error text.
    ''' </summary>
    Public Overloads Function ConnectSqlServer() As String
        Dim isWinAuth As Boolean
        If Authentication = "1" Then
            isWinAuth = True
        Else
            isWinAuth = False
        End If

        Return ConnectSqlServer(ServerName, isWinAuth, UserName, Password)
    End Function

    ''' <summary>
    ''' Returns the folder of master's primary data file, or "" if it cannot be read.
    ''' </summary>
    Public Function GetSqlDataPath() As String
        Dim sPath As String = String.Empty

        Try

            sPath = m_Server.Databases("master").PrimaryFilePath

        Catch ex As Exception
            sPath = ""
        End Try

        Return sPath
    End Function

    ''' <summary>
    ''' Returns the server's default backup folder from its settings, or "" on any error.
    ''' </summary>
    Public Function GetSqlBackupPath() As String
        Dim sPath As String = String.Empty

        Try

            sPath = m_Server.Settings.BackupDirectory

        Catch ex As Exception
            sPath = ""
        End Try

        Return sPath
    End Function

    ''' <summary>
    ''' Builds a new ServerConnection and SMO Server. Reading VersionMajor and Collation needs the
    ''' server, so a wrong name or login fails here and the exception text is returned; "" means
    ''' connected. An empty or Nothing name returns "No server selected" without touching the
    ''' existing objects.
    ''' </summary>
    Public Overloads Function ConnectSqlServer(ByVal ServerName As String, ByVal isWinAuth As Boolean, ByVal sUserName As String, ByVal sPassword As String) As String
        If Not String.IsNullOrEmpty(ServerName) Then
            Try
                m_ServerConnection = New ServerConnection(ServerName)
                If isWinAuth Then
                    m_ServerConnection.LoginSecure = True
                Else
                    m_ServerConnection.LoginSecure = False
                    m_ServerConnection.Login = sUserName
                    m_ServerConnection.Password = sPassword
                End If

                'New SMO connection 
                m_Server = New Server(m_ServerConnection)
                VersionMajor = m_Server.VersionMajor
                Collation = m_Server.Collation
                Return ""
            Catch ex As Exception
                cCom.clsLog.Write("error ConnectSqlServer : " & ex.Message)
                Return ex.ToString
            End Try
        End If
        Return "No server selected"
    End Function

    ''' <summary>
    ''' Matches names ignoring case, so "Shop" and "SHOP" count as the same database here.
    ''' </summary>
    Public Function IsDBExist(ByVal DataBaseName As String) As Boolean

        For Each db As Database In m_Server.Databases
            If db.Name.ToLower = DataBaseName.ToLower Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Uses an exact, case-sensitive match, unlike IsDBExist. Connects first if m_Server is
    ''' Nothing. iSize is 0 whenever False is returned.
    ''' </summary>
    Public Function GetDatabaseSize(ByVal DataBaseName As String, ByRef iSize As Long) As Boolean
        Dim sRes As String

        iSize = 0

        If m_Server Is Nothing Then
            sRes = ConnectSqlServer()
            If sRes <> "" Then
                Return False
            End If
        End If

        For Each db As Database In m_Server.Databases
            If db.Name = DataBaseName Then
                iSize = CLng(db.Size)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True without creating anything when a database of the same name exists, ignoring
    ''' case. Otherwise it creates one with server defaults. Errors are logged and return False.
    ''' </summary>
    Public Function CreateDataBase(ByVal DataBaseName As String) As Boolean

        Try
            For Each db As Database In m_Server.Databases
                If db.Name.ToLower = DataBaseName.ToLower Then
                    Return True
                End If
            Next
            Dim dbNew As New Database(m_Server, DataBaseName)
            dbNew.Create()

            Return True
        Catch ex As Exception
            cCom.clsLog.Write("CreateDataBase " & DataBaseName & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Refreshes SMO's cached lists first so databases created or dropped since the last read are
    ''' seen. Sessions are killed because a drop fails while others are connected. Returns True only
    ''' when the database existed and was dropped; absent names and errors give False.
    ''' </summary>
    Public Function DropDataBase(ByVal DataBaseName As String) As Boolean
        Dim bIsExist As Boolean = False
        Dim db As Database

        Try
            cCom.clsLog.Write("DropDataBase " & DataBaseName)

            If Not (m_ServerConnection.IsOpen) Then
                m_ServerConnection.Connect()
            End If

            m_Server.Refresh()
            m_Server.Databases.Refresh()
            db = m_Server.Databases(DataBaseName)
            If Not (db Is Nothing) Then
                m_Server.KillAllProcesses(DataBaseName)
                bIsExist = True
                db.Drop()
                cCom.clsLog.Write("Database " & DataBaseName & " was dropped")
                Return True
            Else
                cCom.clsLog.Write("Database " & DataBaseName & " does not exist")
            End If

            Return False
        Catch ex As Exception
            cCom.clsLog.Write("DropDataBase " & DataBaseName & " : " & ex.Message)
            Return False
        Finally
            If Not m_ServerConnection Is Nothing Then
                m_ServerConnection.Disconnect()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs every .sql file under SqlDirPath, depth-first: subfolders first, then the folder's own
    ''' files. And rather than AndAlso makes every script run even after a failure, and the result
    ''' is False if any script failed. Progress counts files in the current folder only, one step
    ''' each up to 100, and each call ends at 100.
    ''' </summary>
    Public Function ExecSqls(ByVal SqlDirPath As String, ByRef clsInstall As cInstall) As Boolean
        Dim bIsOK As Boolean = True
        Dim sMsg As String
        Dim iProg As Integer

        CreateConnString()

        sMsg = "Sql Server Installation "
        iProg = 0

        clsInstall.SetMsg(sMsg, iProg)

        'Start directories for exec recursion  
        For Each sDir As String In Directory.GetDirectories(SqlDirPath)
            bIsOK = bIsOK And ExecSqls(sDir, clsInstall)
        Next

        For Each sSql As String In Directory.GetFiles(SqlDirPath, "*.sql")
            sMsg = "Sql Server Installation " & sSql

            If iProg < 100 Then
                iProg += 1
            End If

            clsInstall.SetMsg(sMsg, iProg)

            bIsOK = bIsOK And ExecSql(sSql, clsInstall)
        Next

        sMsg = "Sql Server Installation "
        iProg = 100
        clsInstall.SetMsg(sMsg, iProg)

        If Not (bIsOK) Then
            clsInstall.ErrMsg += "Errors Sql Server Installation" & vbCrLf
        End If

        Return bIsOK

    End Function

    ''' <summary>
    ''' Opens and closes _cn once with a freshly built connection string. On failure ErrDesc gets
    ''' the message.
    ''' </summary>
    Public Function TestConnSql() As Boolean
        CreateConnString()

        Try
            _cn.ConnectionString = _ConnStr
            _cn.Open()
            Return True
        Catch ex As Exception
            ErrDesc = ex.Message
            Return False
        Finally
            If Not (_cn Is Nothing) Then
                _cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Executes one script file, splitting it into batches at lines that read GO, because
    ''' SqlCommand cannot run GO itself. Each non-blank batch runs in order on one open connection.
    ''' The first failing batch stops the file, logs the error, sets ErrDesc and returns False.
    ''' Relies on the caller having built _ConnStr.
    ''' </summary>
    Private Function ExecSql(ByVal SqlPath As String, ByRef clsInstall As cInstall) As Boolean
        Dim fs As StreamReader = Nothing
        Dim sbScript As New Text.StringBuilder
        Dim sLine As String
        Dim sSql As String

        Try
            cCom.clsLog.Write("Exec SqlScript " & SqlPath)

            _cn.ConnectionString = _ConnStr
            _cn.Open()

            _cm.Connection = _cn
            _cm.CommandType = CommandType.Text

            ' Open a StreamReader to a Textfile  
            fs = New StreamReader(SqlPath, System.Text.Encoding.GetEncoding(1255))

            While Not fs.EndOfStream
                sLine = fs.ReadLine
                ' GO matches in any case with surrounding blanks ignored. For example, lines
                ' "CREATE TABLE T (A int)", "go", "SELECT 1" give two batches, and the GO line
                ' itself is never sent.
                If Not sLine Is Nothing AndAlso sLine.ToUpper.Trim.Equals("GO") Then

                    sSql = sbScript.ToString

                    If sSql.Trim <> "" Then
                        _cm.CommandText = sSql
                        _cm.ExecuteNonQuery()
                    End If

                    sbScript.Remove(0, sbScript.Length)
                Else
                    sbScript.Append(sLine & vbCrLf)
                End If
            End While

            ' Runs the text after the last GO, or the whole file if it has none.
            sSql = sbScript.ToString
            If sSql.Trim <> "" Then
                _cm.CommandText = sSql
                _cm.ExecuteNonQuery()
            End If

            Return True

        Catch ex As Exception
            cCom.clsLog.Write("Error ExecSql " & SqlPath & " : " & ex.Message)
            ErrDesc = ex.Message

            Return False
        Finally
            If Not (fs Is Nothing) Then
                fs.Close()
            End If

            If Not (_cn Is Nothing) Then
                _cn.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Runs one SQL text as a single command with a fresh connection string and no GO splitting.
    ''' Progress jumps from 0 to 100. On error only ErrDesc is set.
    ''' </summary>
    Public Function ExecSqlStr(ByVal sSql As String, ByRef clsInstall As cInstall) As Boolean

        Try
            cCom.clsLog.Write("ExecSqlStr : " & sSql)

            Dim sMsg As String = "Exec SqlScript"
            clsInstall.SetMsg(sMsg, 0)

            CreateConnString()

            _cn.ConnectionString = _ConnStr
            _cn.Open()

            _cm.Connection = _cn
            _cm.CommandType = CommandType.Text

            _cm.CommandText = sSql & vbCrLf
            _cm.ExecuteNonQuery()

            clsInstall.SetMsg(sMsg, 100)
            Return True

        Catch ex As Exception
            ErrDesc = ex.Message
            Return False
        Finally
            If Not (_cn Is Nothing) Then
                _cn.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Connects, then drops Database. If the connection fails, the drop is skipped and False is
    ''' returned. Progress reaches 100 only after a drop attempt.
    ''' </summary>
    Public Overrides Function Remove(ByRef clsInstall As cInstall) As Boolean

        Dim sPath As String = System.Environment.SystemDirectory
        Dim bRes As Boolean = False
        Dim sMsg As String
        Dim sErr As String = ""
        Dim iProg As Integer

        Try

            sMsg = "Remove Database " & Database
            cCom.clsLog.Write(sMsg)
            iProg = 0
            clsInstall.SetMsg(sMsg, iProg)

            sErr = ConnectSqlServer()
            If sErr = "" Then
                bRes = DropDataBase(Database)
                sMsg = "Remove Database " & Database
                iProg = 100
                clsInstall.SetMsg(sMsg, iProg)
            End If

            Return bRes

        Catch ex As Exception
            cCom.clsLog.Write("Remove : " & ex.Message)
            clsInstall.ErrMsg += "Error Remove Database " & Database & vbCrLf
            ErrDesc = ex.Message
            Return False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Loads ServerName, Authentication, SqlParam, Database, DataPath and Language from IBrowse.ini
    ''' in the parent of the system folder; for example, C:\Windows\System32 gives
    ''' C:\Windows\IBrowse.ini. Credentials are filled only for Authentication "0": an empty
    ''' SqlParam gives user "sa" with an empty password, otherwise DescryptString decodes it. Other
    ''' modes leave both credentials empty.
    ''' </summary>
    Public Function ReadIBrowseIni() As Boolean
        Dim sPath As String = System.Environment.SystemDirectory
        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing

        Dim iLast As Integer = sPath.LastIndexOf("\")
        If iLast > 0 Then
            sPath = sPath.Substring(0, iLast)
            sPath += "\IBrowse.ini"
        Else
            Return False
        End If

        Try

            If Not (File.Exists(sPath)) Then
                ErrDesc = sPath & " does not exist"
                Return False
            End If

            fs = New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            sr = New StreamReader(fs, System.Text.Encoding.GetEncoding(1255))

            Dim sConfig As String = sr.ReadToEnd

            ' GetIniValue reads a value up to the next carriage return, so one is appended to let
            ' the last line's value be found too.
            sConfig += vbCr

            Dim sValue, sUserName, sPassw As String

            sValue = GetIniValue("Data_Source", sConfig)
            ServerName = sValue

            sValue = GetIniValue("AUTH_MODE", sConfig)
            Authentication = sValue

            sValue = GetIniValue("SQL_PARAM", sConfig)
            SqlParam = sValue

            sValue = GetIniValue("DATABASE", sConfig)
            Database = sValue

            sValue = GetIniValue("DATA_PATH", sConfig)
            DataPath = sValue

            sValue = GetIniValue("LANGUAGE", sConfig)
            Language = sValue

            sUserName = ""
            sPassw = ""
            If Authentication = "0" Then
                If SqlParam.Trim = "" Then
                    sUserName = "sa"
                    sPassw = ""
                Else
                    DescryptString(SqlParam, sUserName, sPassw)
                End If
            End If

            UserName = sUserName
            Password = sPassw


            Return True

        Catch ex As Exception
            ErrDesc = ex.Message
            Return False
        Finally
            If Not (sr Is Nothing) Then
                sr.Close()
            End If
            If Not (fs Is Nothing) Then
                fs.Close()
            End If

        End Try

    End Function


    ''' <summary>
    ''' Reads the first line of CompareDB's result file as a stage number from 1 to 11 and reports
    ''' aMsg(stage) at progress 9 × stage; for example, 3 gives "Compare tables" at 27 and 11 gives
    ''' 99. Unparsable or out-of-range text becomes 0, shown as "Error" at 0. A missing file sets
    ''' iRes to 100 and an empty file to 101, and both return False.
    ''' </summary>
    Public Function ReadCompDB(ByVal clsInstall As cInstall, ByVal sPath As String, ByRef iRes As Integer) As Boolean
        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing
        Dim aMsg() As String = { _
         "Error", _
         "Upgrade Source Database", _
         "Collect information for compare", _
         "Compare tables", _
         "Compare views", _
         "Compare store procedures", _
         "Compare functions", _
         "Upgrade tables", _
         "Upgrade views", _
         "Upgrade store procedures", _
         "Upgrade functions", _
         "Upgrade Target Database"}

        Try
            iRes = 0
            If Not (File.Exists(sPath)) Then
                ErrDesc = sPath & " does not exist"
                cCom.clsLog.Write(ErrDesc)
                iRes = 100
                Return False
            End If

            ' ReadWrite sharing lets the file be read while CompareDB still has it open for
            ' writing.
            fs = New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            sr = New StreamReader(fs, System.Text.Encoding.GetEncoding(1255))

            Dim sLine As String = sr.ReadLine


            If sLine Is Nothing Then
                iRes = 101
                Return False
            End If


            sLine = sLine.Trim

            Try
                iRes = Integer.Parse(sLine)
            Catch ex As Exception
                iRes = 0
            End Try

            If Not (iRes >= 1 AndAlso iRes <= 11) Then
                iRes = 0
            End If

            Dim iProg As Integer = 9 * iRes

            clsInstall.SetMsg(aMsg(iRes), iProg)

            Return True
        Catch ex As Exception
            ErrDesc = ex.Message
            cCom.clsLog.Write("ReadCombDB : iRes = " & iRes.ToString & " : " & ErrDesc)
            Return False
        Finally
            If Not (sr Is Nothing) Then
                sr.Close()
            End If
            If Not (fs Is Nothing) Then
                fs.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Works like ReadIBrowseIni but reads TKPath\TKSQL.INI, with the server under the SERVER key.
    ''' DataPath and Language are not touched.
    ''' </summary>
    Public Function ReadTKSqlIni() As Boolean
        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing

        Dim sPath As String = TKPath + "\TKSQL.INI"

        Try
            cCom.clsLog.Write("Read TKSQL.ini " & sPath)

            If Not (File.Exists(sPath)) Then
                ErrDesc = sPath & " does not exist"
                cCom.clsLog.Write(ErrDesc)
                Return False
            End If

            fs = New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            sr = New StreamReader(fs, System.Text.Encoding.GetEncoding(1255))

            Dim sConfig As String = sr.ReadToEnd
            ' Splitting on carriage return leaves a line feed at the start of each following line;
            ' GetIniValueFromLines trims it off.
            Dim aConfig As String() = sConfig.Split(vbCr)

            Dim sValue, sUserName, sPassw As String

            sValue = GetIniValueFromLines("SERVER", aConfig)
            ServerName = sValue

            sValue = GetIniValueFromLines("AUTH_MODE", aConfig)
            Authentication = sValue

            sValue = GetIniValueFromLines("SQL_PARAM", aConfig)
            SqlParam = sValue

            sValue = GetIniValueFromLines("DATABASE", aConfig)
            Database = sValue

            sUserName = ""
            sPassw = ""
            If Authentication = "0" Then
                If SqlParam.Trim = "" Then
                    sUserName = "sa"
                    sPassw = ""
                Else
                    DescryptString(SqlParam, sUserName, sPassw)
                End If
            End If

            UserName = sUserName
            Password = sPassw

            Return True

        Catch ex As Exception
            ErrDesc = ex.Message
            cCom.clsLog.Write("ReadTKSQLini : " & ErrDesc)
            Return False
        Finally
            If Not (sr Is Nothing) Then
                sr.Close()
            End If
            If Not (fs Is Nothing) Then
                fs.Close()
            End If

        End Try


    End Function

    ''' <summary>
    ''' Rewrites TKPath\TKSQL.INI from scratch with a [REGISTRATION] section holding the current
    ''' time and a [TKWIN] section with the connection settings. BuildSqlParam runs first, so
    ''' SQL_PARAM is encoded from the current UserName and Password. Because of the random filler,
    ''' the encoded text differs on each write.
    ''' </summary>
    Public Function WriteTKSqlIni() As Boolean
        Dim fs As FileStream = Nothing
        Dim sr As StreamWriter = Nothing

        Dim sPath As String = TKPath + "\TKSQL.INI"

        Try
            cCom.clsLog.Write("Write TKSQL.ini " & sPath)

            BuildSqlParam()

            fs = New FileStream(sPath, FileMode.Create, FileAccess.Write, FileShare.Write)
            sr = New StreamWriter(fs, System.Text.Encoding.GetEncoding(1255))
            Dim sLine As String

            'Write Registration
            sLine = "[REGISTRATION]"
            sr.WriteLine(sLine)

            sLine = "REGISTRATION_DATE_TIME=" & _
                DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss")
            sr.WriteLine(sLine)

            'Write Sql Info
            sLine = "[TKWIN]"
            sr.WriteLine(sLine)

            sLine = "SERVER=" & ServerName
            sr.WriteLine(sLine)

            sLine = "AUTH_MODE=" & Authentication
            sr.WriteLine(sLine)

            sLine = "DATABASE=" & Database
            sr.WriteLine(sLine)

            sLine = "SQL_PARAM=" & SqlParam
            sr.WriteLine(sLine)

            Return True

        Catch ex As Exception
            ErrDesc = ex.Message
            cCom.clsLog.Write("WriteTKSQLini : " & ex.Message)
            Return False
        Finally
            If Not (sr Is Nothing) Then
                sr.Close()
            End If
            If Not (fs Is Nothing) Then
                fs.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns True when tksql.exe appears to be in use: renaming it to tksql_r.exe and back fails
    ''' for a file that is held open, and any exception yields True. A missing tksql.exe gives
    ''' False. An old tksql_r.exe is deleted first so the rename has a free name.
    ''' </summary>
    Public Function IsRunTK() As Boolean
        Dim sExe As String = TKPath + "\tksql.exe"
        Dim sExeNew As String = TKPath + "\tksql_r.exe"

        Try
            If Not (File.Exists(sExe)) Then
                Return False
            End If

            If Not (File.Exists(sExeNew)) Then
                'nothing to replace
            Else
                File.SetAttributes(sExeNew, FileAttributes.Normal)
                File.Delete(sExeNew)
            End If

            File.Move(sExe, sExeNew)
            File.Move(sExeNew, sExe)

            Return False
        Catch ex As Exception
            cCom.clsLog.Write("IsRunTK : " & ex.Message)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Returns the value from the first trimmed line that starts with sKey, ignoring case, and
    ''' contains "=". The value is everything after the first "=", trimmed; for example, "server =
    ''' S1" with key SERVER gives "S1". A matching line without "=" is skipped, and no match gives
    ''' "".
    ''' </summary>
    Private Function GetIniValueFromLines(ByVal sKey As String, ByVal aLines() As String) As String

        Dim iPos As Integer
        Dim iLen As Integer
        Dim sLine As String
        Dim sValue As String = ""

        iLen = sKey.Length

        For j As Integer = 0 To aLines.Length - 1
            sLine = aLines(j).Trim

            If sLine.Length >= iLen Then
                If sLine.Substring(0, iLen).Equals(sKey, StringComparison.CurrentCultureIgnoreCase) Then
                    iPos = sLine.IndexOf("=")
                    If iPos < 0 Then
                        sValue = ""
                    Else
                        sValue = sLine.Substring((iPos + 1)).Trim
                        Return sValue
                    End If
                End If
            End If
        Next

        Return sValue

    End Function

    ''' <summary>
    ''' Finds the first "key=" anywhere in the text, case-sensitive, and returns what follows up to
    ''' the next carriage return, trimmed. For example, "AUTH_MODE=1\r\n" gives "1". A missing key,
    ''' or no carriage return after it, gives "".
    ''' </summary>
    Private Function GetIniValue(ByVal sKey As String, ByVal sFile As String) As String

        Dim iPos As Integer = sFile.IndexOf(sKey & "=")

        If iPos < 0 Then
            Return ""
        End If

        iPos += sKey.Length + 1

        Dim iLast = sFile.IndexOf(vbCr, iPos)


        If iLast <= 0 Then
            Return ""
        End If

        Return sFile.Substring(iPos, (iLast - iPos)).Trim

    End Function

    ''' <summary>
    ''' Rebuilds IBrowse.ini in the parent of the system folder. From an existing file it keeps the
    ''' first section header and that section's non-blank lines, minus any containing an _aIBKey
    ''' key; everything non-blank from the second header on is kept verbatim. The fresh key lines go
    ''' into the first section, which is [SYS_PARAM] when there is no file or no header. Lines
    ''' before the first header are not kept.
    ''' </summary>
    Private Function CreateINI(ByRef clsInstall As cInstall) As Boolean
        Dim sLine, sMsg As String
        Dim iProg As Integer
        Dim iLastPos, iLastPosSql As Integer
        Dim sFile() As String
        Dim aFile() As String
        Dim iSqlFlag As Integer = 0
        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing
        Dim sw As StreamWriter = Nothing

        Dim sPath As String = System.Environment.SystemDirectory


        iSqlFlag = 0
        iLastPos = sPath.LastIndexOf("\")

        sPath = sPath.Substring(0, iLastPos)
        sPath += "\IBrowse.ini"

        iLastPos = -1
        iLastPosSql = -1

        'Copy old file 
        If File.Exists(sPath) Then
            Try
                sMsg = "Create IBrowse.ini "
                iProg = 0
                clsInstall.SetMsg(sMsg, iProg)

                BuildSqlParam()

                fs = New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                sr = New StreamReader(fs, System.Text.Encoding.GetEncoding(1255))

                While True
                    sLine = sr.ReadLine
                    If sLine Is Nothing Then
                        Exit While
                    End If

                    ' The first header found starts sFile. iSqlFlag 1 means reading is now inside
                    ' the first section.
                    If sLine <> "" And IsSection(sLine) Then
                        iLastPos += 1
                        ReDim Preserve sFile(iLastPos)
                        sFile(iLastPos) = sLine
                        iSqlFlag = 1
                        Exit While
                    End If
                End While

                If iSqlFlag = 1 Then
                    While True
                        sLine = sr.ReadLine

                        If sLine Is Nothing Then
                            Exit While
                        End If

                        If iSqlFlag = 1 Then
                            If Not (sLine = "") _
                            And Not (ExistsInLine(sLine)) Then
                                ' The second header switches iSqlFlag to 2. From then on each
                                ' non-blank line goes to aFile unchanged, later headers included.
                                If IsSection(sLine) Then
                                    'Change iSqlFlag to 2 second Section
                                    iSqlFlag += 1
                                    iLastPosSql += 1

                                    ReDim Preserve aFile(iLastPosSql)
                                    aFile(iLastPosSql) = sLine 'New line - second section
                                Else

                                    iLastPos += 1
                                    ReDim Preserve sFile(iLastPos)
                                    sFile(iLastPos) = sLine
                                End If
                            End If
                        Else
                            If Not (sLine = "") Then
                                iLastPosSql += 1
                                ReDim Preserve aFile(iLastPosSql)
                                aFile(iLastPosSql) = sLine
                            End If
                        End If
                    End While
                End If

            Catch ex As Exception
                clsInstall.ErrMsg += "Error Create IBrowse.ini " & vbCrLf
                ErrDesc = ex.Message
                Return False
            Finally
                If Not (sr Is Nothing) Then
                    sr.Close()
                End If
                If Not (fs Is Nothing) Then
                    fs.Close()
                End If
            End Try
        Else
            sLine = "[SYS_PARAM]"
            iSqlFlag = 1

            iLastPos += 1
            ReDim Preserve sFile(iLastPos)
            sFile(iLastPos) = sLine
        End If

        If iSqlFlag = 0 Then
            sLine = "[SYS_PARAM]"
            iSqlFlag = 1

            iLastPos += 1
            ReDim Preserve sFile(iLastPos)
            sFile(iLastPos) = sLine
        End If

        'Insert data from OBOP_MAIN pgrogram setup
        sLine = "DATA_BASE_TYPE=0"
        iLastPos += 1
        ReDim Preserve sFile(iLastPos)
        sFile(iLastPos) = sLine


        sLine = "Data_Source=" & ServerName
        iLastPos += 1
        ReDim Preserve sFile(iLastPos)
        sFile(iLastPos) = sLine

        sLine = "AUTH_MODE=" & Authentication
        iLastPos += 1
        ReDim Preserve sFile(iLastPos)
        sFile(iLastPos) = sLine

        If Not (SqlParam = "") Then
            sLine = "SQL_PARAM=" & SqlParam
            iLastPos += 1
            ReDim Preserve sFile(iLastPos)
            sFile(iLastPos) = sLine
        End If

        sLine = "DATABASE=" & Database
        iLastPos += 1
        ReDim Preserve sFile(iLastPos)
        sFile(iLastPos) = sLine

        sLine = "DATA_PATH=" & DataPath
        iLastPos += 1
        ReDim Preserve sFile(iLastPos)
        sFile(iLastPos) = sLine

        sLine = "LANGUAGE=" & Language
        iLastPos += 1
        ReDim Preserve sFile(iLastPos)
        sFile(iLastPos) = sLine
        '-----------------------------------------

        Try
            sMsg = "Create IBrowse.ini "
            iProg = 50
            clsInstall.SetMsg(sMsg, iProg)

            ' The file is deleted first so the OpenOrCreate writer cannot leave the tail of a
            ' longer old file behind.
            If File.Exists(sPath) Then
                File.Delete(sPath)
            End If

            'Write file 
            fs = New FileStream(sPath, FileMode.OpenOrCreate, FileAccess.Write, FileShare.Write)
            sw = New StreamWriter(fs, System.Text.Encoding.GetEncoding(1255))

            'Write SYS_PARAM section
            For j As Integer = 0 To sFile.Length - 1
                sw.WriteLine(sFile(j))
            Next

            'Write SQL 
            If iSqlFlag > 1 Then
                For j As Integer = 0 To aFile.Length - 1
                    sw.WriteLine(aFile(j))
                Next
            End If

            sMsg = "Create IBrowse.ini "
            iProg = 100
            clsInstall.SetMsg(sMsg, iProg)

        Catch ex As Exception
            clsInstall.ErrMsg += "Error Create IBrowse.ini " & vbCrLf
            ErrDesc = ex.Message
            Return False
        Finally
            If Not (sw Is Nothing) Then
                sw.Close()
            End If
            If Not (fs Is Nothing) Then
                fs.Close()
            End If
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Tests for the key as a substring, ignoring case, so a line mentioning a key anywhere, not
    ''' only at its start, counts.
    ''' </summary>
    Private Function ExistsInLine(ByVal sLine As String) As Boolean

        For Each sKey As String In _aIBKey
            If sLine.ToUpper.IndexOf(sKey.ToUpper) >= 0 Then
                Return True
            End If
        Next

        Return False


    End Function

    ''' <summary>
    ''' Returns True for a line that, once trimmed, starts with "[" and ends with "]".
    ''' </summary>
    Private Function IsSection(ByVal sLine As String) As Boolean

        sLine = Trim(sLine)


        If sLine.StartsWith("[") AndAlso _
            sLine.EndsWith("]") Then
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Stores the encoded form of UserName and Password in SqlParam before an INI file is written.
    ''' </summary>
    Private Sub BuildSqlParam()
        SqlParam = IncryptToString(UserName, Password)
    End Sub
#Region "Crypt"

    ''' <summary>
    ''' Reverses IncryptToString. It recomputes the six offsets from the stored string, then reads
    ''' the user name (indicator 0) and password (indicator 1) from their slots.
    ''' </summary>
    Public Sub DescryptString(ByVal szIncrStr As String, ByRef userName As String, ByRef Passw As String)
        Dim KeyPos(6) As Integer

        Randomize()

        CalcPosition(szIncrStr, KeyPos)

        BuildDescriptStr(szIncrStr, KeyPos, 0, userName)
        BuildDescriptStr(szIncrStr, KeyPos, 1, Passw)

    End Sub

    ''' <summary>
    ''' Encodes the two strings into a 254-character hex string. First 127 random hex pairs are
    ''' generated and offsets are derived from them. Then each string's length and characters are
    ''' written over some of the random pairs.
    ''' </summary>
    Public Function IncryptToString(ByVal userName As String, ByVal Passw As String) As String
        Dim i As Integer
        Dim KeyPos(6) As Integer
        Dim szIncrStr As String
        Dim sbResult As New Text.StringBuilder

        Randomize()

        For i = 0 To 253 Step 2
            sbResult.Append(LavRnd())
        Next

        szIncrStr = sbResult.ToString

        CalcPosition(szIncrStr, KeyPos)

        BuildIncryptStr(userName, KeyPos, 0, szIncrStr)
        BuildIncryptStr(Passw, KeyPos, 1, szIncrStr)

        Return szIncrStr.ToString
    End Function

    ''' <summary>
    ''' Returns one random value from 1 to 250 as two hex characters.
    ''' </summary>
    Private Function LavRnd() As String
        Dim iVal As Integer

        iVal = Int(250 * Rnd() + 1)

        Return Int2Char(CInt(iVal / 16)) & Int2Char(iVal Mod 16)
    End Function

    ''' <summary>
    ''' Maps 1 to 9 to digits and 10 to 15 to "A" to "F". Every other value, 0 included, becomes
    ''' "0".
    ''' </summary>
    Private Function Int2Char(ByVal iVal As Integer) As String
        If (iVal >= 1) And (iVal <= 9) Then
            Return CStr(iVal)
        ElseIf iVal = 10 Then
            Return "A"
        ElseIf iVal = 11 Then
            Return "B"
        ElseIf iVal = 12 Then
            Return "C"
        ElseIf iVal = 13 Then
            Return "D"
        ElseIf iVal = 14 Then
            Return "E"
        ElseIf iVal = 15 Then
            Return "F"
        End If

        Return "0"
    End Function

    ''' <summary>
    ''' Picks the six write offsets. The smaller hex value of the characters at 1-based positions 43
    ''' and 86 selects a rotation of the six base offsets; for example, "5" and "2" give 2, so
    ''' KeyPos becomes 87, 129, 171, 214, 1, 44. Only indices 0 to 5 are filled.
    ''' </summary>
    Private Sub CalcPosition(ByVal szResult As String, ByRef KeyPos() As Integer)
        Dim KeyBase(6) As Integer
        Dim iIndex, nKeyInd As Integer

        KeyBase(0) = 1
        KeyBase(1) = 44
        KeyBase(2) = 87
        KeyBase(3) = 129
        KeyBase(4) = 171
        KeyBase(5) = 214

        nKeyInd = IMin(Char2Int(Mid(szResult, 43, 1)), Char2Int(Mid(szResult, 86, 1)))

        For iIndex = 0 To 5
            KeyPos(iIndex) = KeyBase((nKeyInd + iIndex) Mod 6)
        Next
    End Sub

    Private Function IMin(ByVal iVal1 As Integer, ByVal iVal2 As Integer)
        If iVal1 < iVal2 Then
            Return iVal1
        Else
            Return iVal2
        End If
    End Function

    ''' <summary>
    ''' Inverse of Int2Char for one character. "A" to "F" give 10 to 15, and a digit converts
    ''' through VB's implicit string-to-integer conversion.
    ''' </summary>
    Private Function Char2Int(ByVal szVal As String) As Integer
        Dim szTempBuf As String

        szTempBuf = Mid(szVal, 1, 1)

        If szTempBuf = "A" Then
            Return 10
        ElseIf szTempBuf = "B" Then
            Return 11
        ElseIf szTempBuf = "C" Then
            Return 12
        ElseIf szTempBuf = "D" Then
            Return 13
        ElseIf szTempBuf = "E" Then
            Return 14
        ElseIf szTempBuf = "F" Then
            Return 15
        End If

        Return szTempBuf
    End Function

    ''' <summary>
    ''' Writes one string into szResult. Its length goes as two hex characters at nStartPos, then
    ''' each character i goes as a hex pair. For i = 2, 5, 8 and so on, the pair sits in sequence at
    ''' nStartPos + 2(i+1). For i = 0, 3 and so on, it goes to MatrixIncr(0) + 2i and the pair
    ''' already there moves to the sequence slot; i = 1, 4 and so on work the same with
    ''' MatrixIncr(1).
    ''' </summary>
    Public Sub BuildIncryptStr(ByVal szSourse As String, ByVal KeyPos() As Integer, ByVal nSourIndicator As Integer, ByRef szResult As String)
        Dim i As Integer
        Dim nFlag As Integer
        Dim iChar As Integer
        Dim MatrixIncr(2) As Integer
        Dim nLen, nStartPos As Integer

        If nSourIndicator = 0 Then
            nStartPos = KeyPos(0)
            MatrixIncr(0) = KeyPos(2)
            MatrixIncr(1) = KeyPos(4)
        Else
            nStartPos = KeyPos(1)
            MatrixIncr(0) = KeyPos(3)
            MatrixIncr(1) = KeyPos(5)
        End If

        nLen = Len(szSourse)

        ' Mid used as a statement overwrites characters in place, so szResult keeps its
        ' 254-character length.
        Mid(szResult, nStartPos, 2) = Int2DoubleChar(nLen)

        For i = 0 To nLen - 1
            nFlag = (i + 1) Mod 3
            iChar = Asc(Mid(szSourse, 1 + i, 1))

            If nFlag = 0 Then
                Mid(szResult, nStartPos + 2 * (i + 1), 2) = Int2DoubleChar(iChar)
            ElseIf nFlag = 1 Then
                Mid(szResult, nStartPos + 2 * (i + 1), 2) = Mid(szResult, _
                        MatrixIncr(0) + 2 * i, 2)
                Mid(szResult, MatrixIncr(0) + 2 * i, 2) = _
                Int2DoubleChar(iChar)
            Else
                Mid(szResult, nStartPos + 2 * (i + 1), 2) = Mid(szResult, _
                        MatrixIncr(1) + 2 * i, 2)
                Mid(szResult, MatrixIncr(1) + 2 * i, 2) = _
                Int2DoubleChar(iChar)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Converts a value to two hex characters, truncating the division. For example, 97 gives "6"
    ''' and "1".
    ''' </summary>
    Private Function Int2DoubleChar(ByVal iVal As Integer) As String
        Return Int2Char(CInt(Int(iVal / 16))) & Int2Char(iVal Mod 16)
    End Function

    ''' <summary>
    ''' Mirrors BuildIncryptStr. It reads the length at nStartPos, then takes character i from the
    ''' sequence slot when (i+1) Mod 3 is 0 and from the MatrixIncr(0) or MatrixIncr(1) slot
    ''' otherwise. A length of 0 gives "".
    ''' </summary>
    Public Sub BuildDescriptStr(ByVal szIncrStr As String, ByVal KeyPos() As Integer, ByVal nIndicator As Integer, ByRef szUserPassw As String)
        Dim i As Integer
        Dim nFlag As Integer
        Dim iChar As Integer
        Dim MatrixIncr(2) As Integer
        Dim nLen, nStartPos As Integer

        If nIndicator = 0 Then
            nStartPos = KeyPos(0)
            MatrixIncr(0) = KeyPos(2)
            MatrixIncr(1) = KeyPos(4)
        Else
            nStartPos = KeyPos(1)
            MatrixIncr(0) = KeyPos(3)
            MatrixIncr(1) = KeyPos(5)
        End If

        nLen = DoubleChar2Int(Mid(szIncrStr, nStartPos, 2))
        If nLen > 0 Then
            szUserPassw = Space(nLen)
            For i = 0 To nLen - 1
                nFlag = (i + 1) Mod 3

                If nFlag = 0 Then
                    iChar = DoubleChar2Int(Mid(szIncrStr, _
                    nStartPos + 2 * (i + 1), 2))

                ElseIf nFlag = 1 Then
                    iChar = DoubleChar2Int(Mid(szIncrStr, _
                    MatrixIncr(0) + 2 * i, 2))
                Else
                    iChar = DoubleChar2Int(Mid(szIncrStr, _
                    MatrixIncr(1) + 2 * i, 2))
                End If

                Mid(szUserPassw, 1 + i, 1) = Chr(iChar)

            Next
        Else
            szUserPassw = ""
        End If

    End Sub

    ''' <summary>
    ''' Turns two hex characters into a number; for example, "61" gives 6 × 16 + 1 = 97.
    ''' </summary>
    Private Function DoubleChar2Int(ByVal szVal As String) As Integer
        Return Char2Int(szVal) * 16 + Char2Int(Mid(szVal, 2, 1))
    End Function

#End Region

#Region " Install "

    ''' <summary>
    ''' Installs the database according to Index. 0 runs the SQL scripts only. 1 backs up an
    ''' existing database, restores the source backup over it, and runs the scripts only when there
    ''' was nothing to back up. 2 restores into Database when it is absent, then runs the scripts;
    ''' when it exists, the backup is restored as Database_TEMP and that result is returned. Each
    ''' stage sets its m_bitStage bit for Rollback, and a cancel returns False with the bits left as
    ''' they are.
    ''' </summary>
    Public Overrides Function Create(ByRef clsInstall As cInstall) As Boolean
        Dim bIsOK As Boolean = True
        Dim sbackupName As String
        Dim sMsg As String

        Dim bIsExist As Boolean = False
        Dim sPath As String

        If cCom.gCancelStart Then Return False

        Try

            sMsg = ConnectSqlServer()

            'Create New Db
            If sMsg = "" Then
                bIsOK = True

                If Index = 1 Or Index = 2 Then

                    bIsExist = IsDBExist(Database)
                    If bIsExist Then
                        'Backup DB
                        If Not (Directory.Exists(DBBackupPath)) Then
                            Directory.CreateDirectory(DBBackupPath)
                        End If

                        ' For example, DBBackupPath "D:\Bak" and Database "Shop" give
                        ' "D:\Bak\Shop.bak". Rollback builds the same name to find the file.
                        sbackupName = DBBackupPath & "\" & Database & ".bak"

                        bIsOK = Backup(clsInstall, Database, sbackupName)
                        If Not bIsOK Then Return False

                        m_bitStage.Item(0) = True 'Mark for backup
                        If cCom.gCancelStart Then Return False
                    Else
                        cCom.clsLog.Write("Database " & Database & " does not exist.")
                    End If

                    sPath = Me.DBSourcePath & "\" & Database & ".bak"

                    If Index = 1 OrElse (Index = 2 AndAlso Not bIsExist) Then
                        bIsOK = Restore(clsInstall, Database, sPath, True)
                        m_bitStage.Item(1) = True 'Mark for restore
                    ElseIf Index = 2 AndAlso bIsExist Then
                        bIsOK = Restore(clsInstall, Database & "_TEMP", sPath, True)
                        m_bitStage.Item(3) = True 'Mark for restore temp
                    End If

                End If

                If cCom.gCancelStart Then Return False

                ' Scripts run for Index 0, for Index 1 when no backup was taken, and for Index 2
                ' when the database did not exist.
                If Index = 0 Or (Index = 1 AndAlso Not m_bitStage.Item(0)) Or _
                                     (Index = 2 AndAlso Not bIsExist) Then
                    If bIsOK Then  'Restore success
                        'Start Create DB
                        clsInstall.SetMsg("exec Sql Scripts", 0)

                        CreateConnString()

                        bIsOK = ExecSqls(SqlScriptPath, clsInstall)
                        If bIsOK Then
                            m_bitStage.Item(2) = True 'Mark for Create DB. Используем для роллбека
                        End If

                        If cCom.gCancelStart Then Return False

                        If Index = 2 AndAlso m_bitStage.Item(3) Then
                            bIsOK = DropDataBase(Database & "_TEMP")
                            m_bitStage.Item(3) = False
                        End If

                        Return bIsOK
                    Else
                        Return False
                    End If
                End If
            Else
                clsInstall.ErrMsg = sMsg
                Return False
            End If

            Return bIsOK
        Catch ex As Exception
            cCom.clsLog.Write("error Create : " & ex.Message)
            clsInstall.ErrMsg = "error Create : " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Undoes Create using m_bitStage. It drops the _TEMP copy for Index 2, then drops Database if
    ''' it was restored or scripted. If a pre-install backup was taken and its file exists, it
    ''' restores that backup and deletes the .bak after a successful restore. The result is that of
    ''' the last step attempted.
    ''' </summary>
    Public Function Rollback(ByRef clsInstall As cInstall) As Boolean
        Dim bIsOK As Boolean = True
        Dim sPath As String
        Dim sbackupName As String
        Dim sMsg As String

        sbackupName = DBBackupPath & "\" & Database & ".bak"
        If Index = 2 AndAlso m_bitStage.Item(3) Then
            bIsOK = DropDataBase(Database & "_TEMP")
            m_bitStage.Item(3) = False
        End If

        If m_bitStage.Item(1) OrElse m_bitStage.Item(2) Then
            bIsOK = DropDataBase(Database)
        End If

        If m_bitStage.Item(0) Then  'restore DB after falure
            Try
                If File.Exists(sbackupName) Then
                    bIsOK = Restore(clsInstall, Database, sbackupName, True)
                    If bIsOK Then File.Delete(sbackupName)
                End If
            Catch ex As Exception
                cCom.clsLog.Write("Rollback : " & ex.Message)
            End Try

        End If
        Return bIsOK
    End Function

#End Region

    ''' <summary>
    ''' Writes the version and update date into the SYSEXT2 rows 'version' and 'upd_date' using
    ''' parameters, with Nothing turned into "". Parameters are cleared before, between and after
    ''' the updates because _cm is shared. On exception the error is logged and the function returns
    ''' its default False.
    ''' </summary>
    Public Function UpdateVersion_TkSql(ByVal sTk_Ver As String, ByVal sTk_Update As String) As Boolean
        Try
            CreateConnString()
            _cn.ConnectionString = _ConnStr
            _cn.Open()

            _cm.Connection = _cn
            _cm.CommandType = CommandType.Text
            _cm.Parameters.Clear()
            Dim sSql As String = "UPDATE SYSEXT2 SET VALUE = @Value WHERE     (PARAM = 'version') "
            _cm.CommandText = sSql
            _cm.Parameters.AddWithValue("@Value", If(sTk_Ver, ""))
            _cm.ExecuteNonQuery()
            _cm.Parameters.Clear()

            sSql = "UPDATE SYSEXT2 SET VALUE = @Value WHERE     (PARAM = 'upd_date') "
            _cm.CommandText = sSql
            _cm.Parameters.AddWithValue("@Value", If(sTk_Update, ""))
            _cm.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            cCom.clsLog.Write("UpdateVersion_TkSql : " & ex.Message)
        Finally
            _cm.Parameters.Clear()
            If Not (_cn Is Nothing) Then
                _cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Starts with all four stage bits off and Windows authentication ("1") as the default.
    ''' </summary>
    Public Sub New()

        m_bitStage = New BitArray(4, False)
        Authentication = "1"
        ErrDesc = ""

    End Sub

End Class
