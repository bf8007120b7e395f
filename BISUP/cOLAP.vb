''' <summary>
''' Installs an Analysis Services database from an .abf file and can undo that install. Create saves
''' any existing database of the same name to DBBackupPath, restores the source file over it with
''' overwrite on, and then points the restored data source at a SQL server taken from lstSQL. Every
''' shown method creates its own Server object and connects it to ServerName or to a given string.
''' m_bitStage keeps the instance's progress between Create and Rollback, so Rollback must be called
''' on the same object that ran Create. ConfigureConnStringOLAP and RestoreOLAPDatabase are separate
''' routes that Create does not call.
''' </summary>
Public Class cOLAP
    Inherits cDatabase
    ''' <summary>
    ''' Set only by CreateConnStringOLAP and read by ConfigureConnStringOLAP right after it is
    ''' built.
    ''' </summary>
    Private _ConnStrOLAP As String
    Private _DatabaseOLAP As String
    ''' <summary>
    ''' Bit 0 means Create took a backup and bit 1 means it ran a restore. Bit 0 is set only when
    ''' the backup succeeded (a failed backup ends Create before the restore); bit 1 is set whether
    ''' or not the restore succeeded. Rollback reads them to choose what to undo.
    ''' </summary>
    Private m_bitStage As BitArray = New BitArray(3, False)
    ''' <summary>
    ''' Builds an OLE DB string with integrated Windows security for the relational TimeKeeperBI_Dwh
    ''' catalog on ServerName, for example "...;Initial Catalog=TimeKeeperBI_Dwh;Data Source=SRV1;".
    ''' </summary>
    Private Sub CreateConnStringOLAP()
        _ConnStrOLAP = "Provider=SQLOLEDB.1;Integrated Security=SSPI;Persist Security Info=False" & _
        ";Initial Catalog=TimeKeeperBI_Dwh;Data Source=" & _
         ServerName & ";"
    End Sub

    ''' <summary>
    ''' Create checks gCancelStart before any work, after the backup and after the restore. A cancel
    ''' after the restore returns False but leaves the stage bits set, so Rollback can still undo
    ''' the work.
    ''' </summary>
    Overrides Function Create(ByRef clsInstall As cInstall) As Boolean
        Dim sDBBackUpName As String
        Dim bStatus As Boolean = True
        If gCancelStart Then
            Return False
        End If

        bStatus = True
        ' IsDBExist also returns False when it cannot connect. That case is logged as a missing
        ' database, and the Restore below then tries to connect again.
        If IsDbExist(Database) Then
            If Not IO.Directory.Exists(DBBackupPath) Then
                IO.Directory.CreateDirectory(DBBackupPath)
            End If
            ' With DBBackupPath "C:\Bak" and Database "Sales", the file is "C:\Bak\Sales.abf".
            ' Rollback rebuilds the same path, and Backup overwrites an older file of that name.
            sDBBackUpName = DBBackupPath & "\" & Database & ".abf"
            bStatus = Backup(clsInstall, Database, sDBBackUpName)
            If Not bStatus Then
                Return False
            End If

            m_bitStage(0) = True
            If gCancelStart Then
                Return False
            End If
        Else
            clsLog.Write("Database " & Database & " does not exist.")
        End If
        Dim sDBFileNameSource As String
        ' The source file uses the same "<Database>.abf" naming, but under DBSourcePath.
        sDBFileNameSource = DBSourcePath & "\" & Database & ".abf"
        ' Only the restore result decides whether the connection string is rewritten.
        bStatus = Restore(clsInstall, Database, sDBFileNameSource)
        m_bitStage(1) = True
        If bStatus Then
            bStatus = Put_DWH_ConnStr(clsInstall, Database)
        End If
        If gCancelStart Then
            Return False
        End If
        Return bStatus
    End Function

    ''' <summary>
    ''' Rollback first drops whatever Create restored, then restores the saved backup. When a backup
    ''' file is found, the restore result replaces the Remove result. When no stage bit is set, it
    ''' returns True and does nothing.
    ''' </summary>
    Function Rollback(ByRef clsInstall As cInstall) As Boolean
        Dim sDBBackUpName As String
        Dim bStatus As Boolean = True

        bStatus = True

        If m_bitStage(1) Then 'Restore Succeed
            bStatus = Remove(clsInstall)
        End If
        If m_bitStage(0) Then 'Backup before restore 

            sDBBackUpName = DBBackupPath & "\" & Database & ".abf"
            Try
                ' If the backup file is gone, nothing is restored and bStatus keeps the result of
                ' Remove.
                If System.IO.File.Exists(sDBBackUpName) Then
                    bStatus = Restore(clsInstall, Database, sDBBackUpName)
                    ' The backup file is deleted only when Restore succeeded, so a failed restore
                    ' leaves the saved copy in place.
                    If bStatus Then System.IO.File.Delete(sDBBackUpName)
                End If
            Catch ex As Exception
                ' Restore handles its own errors, so this mainly catches file-check or delete
                ' failures. bStatus keeps its earlier value in that case.
                clsLog.Write("Rollback : " & ex.Message)
            End Try
        End If
        Return bStatus
    End Function

    ''' <summary>
    ''' Remove drops the database named Database and reports progress at 20, 40 and 100. A database
    ''' that is not found is only logged and still counts as success.
    ''' </summary>
    Overrides Function Remove(ByRef clsInstall As cInstall) As Boolean
        Dim oServer As New Microsoft.AnalysisServices.Server
        Dim sTmp As String
        Try
            If Not ConnectOLAP(oServer, clsInstall) Then
                Return False
            End If
            Dim nProgress As Integer = 20
            sTmp = "Drop OLAP " & Database
            clsInstall.SetMsg(sTmp, nProgress)
            Dim oDatabase As Microsoft.AnalysisServices.Database
            oDatabase = oServer.Databases.FindByName(Database)
            If Not (oDatabase Is Nothing) Then
                nProgress = 40
                clsInstall.SetMsg(sTmp, nProgress)
                clsLog.Write(sTmp)
                oDatabase.Drop()
                nProgress = 100
                clsInstall.SetMsg(sTmp & " finished ", nProgress)

            Else
                sTmp = "Database " & Database & " does not exist"
                clsLog.Write(sTmp)

            End If
            oServer.Disconnect()
            Return True
        Catch ex As Exception
            sTmp = "Cannot drop OLAP Database:" & Database & " : " & ex.Message
            clsLog.Write(sTmp)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds an MSOLAP string for the TimeKeeperBI_UDM cube catalog on ServerName. It is separate
    ''' from the relational OLE DB string built in CreateConnStringOLAP.
    ''' </summary>
    Public Function ConnectionString() As String
        Return String.Format("Provider=MSOLAP;Integrated Security=SSPI;Persist Security Info=False" & _
      ";Data Source={0};Initial Catalog=TimeKeeperBI_UDM;", _
       ServerName)
    End Function


    ''' <summary>
    ''' Connects with the caller's string rather than ServerName and restores only when no database
    ''' of that name exists. If the database already exists, no Return is reached, so the function
    ''' yields Boolean's default False. Error text goes to both sErrorString and ErrDesc.
    ''' </summary>
    Function RestoreOLAPDatabase(ByVal sOlapConnectionString As String, _
      ByVal sConString2DranovioDwh As String, ByVal sOLAP_DbName As String, ByVal ABFfileName As String, ByRef sErrorString As String) As Boolean

        Dim oServer As New Microsoft.AnalysisServices.Server

        Try
            oServer.Connect(sOlapConnectionString)
        Catch e As Exception
            sErrorString = "DOTNET Cannot connect to OLAP Server Connection String:" & sOlapConnectionString & " Exception:" & e.ToString
            ErrDesc = sErrorString
            Return False
        End Try


        'Check whether database exists
        Dim database As Microsoft.AnalysisServices.Database
        Try
            database = oServer.Databases.FindByName(sOLAP_DbName)
            If database Is Nothing Then
                ' No overwrite flag is passed here, which matches the restore happening only when
                ' the name is absent.
                oServer.Restore(ABFfileName, sOLAP_DbName)
                oServer.Update()
                ' Update, Reconnect and Refresh reload the server metadata, so the FindByName
                ' check below sees the restored database.
                oServer.Reconnect()
                oServer.Refresh()
                database = oServer.Databases.FindByName(sOLAP_DbName)
                If database Is Nothing Then
                    Return False
                End If
                Return True
            End If
        Catch e As Exception
            sErrorString = "DOTNET Cannot restore OLAP Database:" + sOLAP_DbName + " from abf file:" + ABFfileName + " Exception:" + e.ToString
            ErrDesc = sErrorString
            Return False
        End Try


    End Function


    ' connect to OLAP server
    ' @return:
    '   True - connect succeeded
    '   False - connect failed
    Private Function ConnectOLAP(ByVal oServer As Microsoft.AnalysisServices.Server, ByRef clsInstall As cInstall) As Boolean
        Try
            Dim nProgress As Integer = 0
            clsInstall.SetMsg("Connect OLAP", nProgress)
            ' Connects to ServerName and leaves the connection open; the caller owns oServer and
            ' must disconnect it.
            oServer.Connect(ServerName)
            Return True
        Catch ex As Exception
            Dim sTmp As String
            sTmp = "Cannot connect to OLAP Server " & ServerName & " Exception:" & ex.ToString
            clsLog.Write(sTmp)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above, but it sends no progress message and also copies the error into
    ''' ErrDesc. IsDBExist uses it because it has no cInstall.
    ''' </summary>
    Private Function ConnectOLAP(ByVal oServer As Microsoft.AnalysisServices.Server) As Boolean
        Try
            Dim nProgress As Integer = 0
            oServer.Connect(ServerName)
            Return True
        Catch ex As Exception
            Dim sTmp As String
            sTmp = "Cannot connect to OLAP Server " & ServerName & " Exception : " & ex.ToString
            clsLog.Write(sTmp)
            ErrDesc = sTmp
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connection probe for any server name, independent of ServerName. The Finally block
    ''' disconnects whether or not the connect worked.
    ''' </summary>
    Public Function IsConnectOLAP(ByVal pServerName As String) As Boolean
        Dim oServer As New Microsoft.AnalysisServices.Server
        Try
            oServer.Connect(pServerName)
            Return True

        Catch ex As Exception
            Dim sTmp As String
            sTmp = "Cannot connect to OLAP Server " + pServerName + " Exception:" & ex.ToString
            clsLog.Write(sTmp)
            Return False
        Finally
            oServer.Disconnect()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the whole connection string of the first data source with the fixed string from
    ''' CreateConnStringOLAP. A database with no data sources throws at DataSources(0), which is
    ''' caught and returns False. A missing database also gives False.
    ''' </summary>
    Function ConfigureConnStringOLAP(ByVal sOLAP_DbName As String, ByRef clsInstall As cInstall) As Boolean
        Dim msg As String
        Dim oServer As New Microsoft.AnalysisServices.Server

        Try
            Dim nProgress As Integer = 0
            clsInstall.SetMsg("Configure Connection String Olap ", nProgress)
            clsLog.Write("Configure Connection String of Data Source")
            If Not ConnectOLAP(oServer, clsInstall) Then
                Return False
            End If
            Dim database As Microsoft.AnalysisServices.Database
            database = oServer.Databases.FindByName(sOLAP_DbName)
            If Not (database Is Nothing) Then
                CreateConnStringOLAP()

                database.DataSources(0).ConnectionString = _ConnStrOLAP

                ' The changes go to the server in this order: data source, then database, then
                ' server.
                database.DataSources(0).Update()
                database.Update()
                oServer.Update()
                oServer.Disconnect()
                Return True
            End If
            clsLog.Write("Cannot find OLAP Database " & sOLAP_DbName)
            oServer.Disconnect()
            Return False
        Catch ex As Exception
            msg = "ConfigureConnStringOLAP Exception:" + ex.ToString
            clsLog.Write(msg)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites any existing database named databaseName. The Finally block checks the live
    ''' connection state and disconnects only when it is still open.
    ''' </summary>
    Function Restore(ByRef clsInstall As cInstall, ByVal databaseName As String, ByVal backupFilename As String) As Boolean
        Dim oServer As New Microsoft.AnalysisServices.Server
        Try

            If Not ConnectOLAP(oServer, clsInstall) Then
                Return False
            End If
            Dim database As Microsoft.AnalysisServices.Database
            Dim nProgress As Integer = 20
            Dim sTmp As String
            sTmp = "Restore OLAP " & databaseName & " from " & backupFilename
            clsInstall.SetMsg(sTmp, nProgress)
            oServer.Restore(backupFilename, databaseName, True)
            clsLog.Write(sTmp)
            nProgress = 100
            clsInstall.SetMsg(sTmp, nProgress)
            Return True

        Catch ex As Exception
            Dim sTmp As String
            sTmp = "Cannot restore OLAP Database:" & databaseName & " from abf file:" & backupFilename & " : " & ex.Message
            clsLog.Write(sTmp)
            Return False
        Finally
            If oServer.GetConnectionState(True) = ConnectionState.Open Then

                oServer.Disconnect()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Replaces only the Data Source value in the first data source's connection string and keeps
    ''' every other key. Example: "Provider=SQLOLEDB.1;Data Source=OLD;Initial Catalog=X" becomes
    ''' "Provider=SQLOLEDB.1;Data Source=NEW;Initial Catalog=X;". A missing database or zero data
    ''' sources is only logged and still returns True.
    ''' </summary>
    Function Put_DWH_ConnStr(ByRef clsInstall As cInstall, ByVal databaseName As String) As Boolean
        Dim oServer As New Microsoft.AnalysisServices.Server
        Try

            If Not ConnectOLAP(oServer, clsInstall) Then
                Return False
            End If
            Dim database As Microsoft.AnalysisServices.Database
            database = oServer.Databases.FindByName(databaseName)
            If Not (database Is Nothing) Then

                If database.DataSources.Count > 0 Then
                    Dim oSQL As cSQL
                    ' The new server name comes from the cSQL at index 1 of lstSQL.
                    oSQL = lstSQL.Item(1)
                    Dim sConnStr As String = database.DataSources(0).ConnectionString
                    ' A ";" is added after every piece, so an input ending in ";" gains an extra
                    ' empty segment: "A;B;" becomes "A;B;;".
                    Dim ssArr As String() = sConnStr.Split(";")
                    sConnStr = ""
                    For i As Integer = 0 To ssArr.Length - 1
                        ' The key match ignores case and leading spaces, so " data source=x" is
                        ' also replaced.
                        If ssArr(i).Trim.ToLower.StartsWith("data source") Then
                            ' Only the text before the first "=" is kept as the key, and anything
                            ' after a second "=" is dropped.
                            Dim sArr As String() = ssArr(i).Split("=")
                            sArr(1) = oSQL.ServerName
                            ssArr(i) = sArr(0) & "=" & sArr(1)
                        End If
                        sConnStr = sConnStr & ssArr(i) & ";"
                    Next

                    Dim nProgress As Integer = 80
                    Dim sTmp As String
                    sTmp = "Correct Connection String of " & databaseName
                    clsInstall.SetMsg(sTmp, nProgress)
                    clsLog.Write(sTmp & " " & sConnStr)

                    database.DataSources(0).ConnectionString = sConnStr
                    database.DataSources(0).Update()
                    nProgress = 100
                    clsInstall.SetMsg(sTmp, nProgress)
                End If
            Else
                Dim sTmp As String
                sTmp = "Put_DWH_ConnStr : Database " & databaseName & " does not exist"
                clsLog.Write(sTmp)
            End If


            Return True

        Catch ex As Exception
            Dim sTmp As String
            sTmp = "Put_DWH_ConnStr : " & ex.Message
            clsLog.Write(sTmp)
            Return False
        Finally
            If oServer.GetConnectionState(True) = ConnectionState.Open Then

                oServer.Disconnect()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Used by Create to decide whether to back up. A failed connect, an exception and an absent
    ''' database all return False.
    ''' </summary>
    Function IsDBExist(ByVal sOLAP_DbName As String) As Boolean
        Dim bSuccess As Boolean
        Dim oServer As New Microsoft.AnalysisServices.Server
        Try
            If Not ConnectOLAP(oServer) Then
                Return False
            End If
            Dim database As Microsoft.AnalysisServices.Database
            database = oServer.Databases.FindByName(sOLAP_DbName)
            If database Is Nothing Then
                bSuccess = False
            Else
                bSuccess = True
            End If
            oServer.Disconnect()
            Return bSuccess
        Catch ex As Exception
            Dim sTmp As String
            sTmp = "IsDBExists : " & sOLAP_DbName & " : " & ex.ToString
            clsLog.Write(sTmp)
            ErrDesc = sTmp
            Return False
        End Try
    End Function


    ''' <summary>
    ''' A missing database is only logged and returns True without writing a file. Unlike the other
    ''' methods, a failure also sets clsInstall.ErrMsg.
    ''' </summary>
    Function Backup(ByRef clsInstall As cInstall, ByVal databaseName As String,
    ByVal backupFilename As String) As Boolean
        Dim oServer As New Microsoft.AnalysisServices.Server
        Try

            If Not ConnectOLAP(oServer, clsInstall) Then
                Return False
            End If
            Dim database As Microsoft.AnalysisServices.Database
            database = oServer.Databases.FindByName(databaseName)
            If Not (database Is Nothing) Then
                Dim nProgress As Integer = 20
                Dim sTmp As String
                sTmp = "Backup OLAP " & databaseName & " to " & backupFilename
                clsInstall.SetMsg(sTmp, nProgress)
                clsLog.Write(sTmp)
                ' The True argument lets the backup replace an existing file at backupFilename.
                database.Backup(backupFilename, True)
                nProgress = 100
                clsInstall.SetMsg("Backup OLAP finished ", nProgress)
            Else
                Dim sTmp As String
                sTmp = "Database " & databaseName & " does not exist"
                clsLog.Write(sTmp)

            End If
            Return True
        Catch ex As Exception
            Dim sTmp As String
            sTmp = "Cannot backup OLAP Database:" & databaseName & " to abf file:" & backupFilename & " Exception:" & ex.Message
            clsLog.Write(sTmp)
            clsInstall.ErrMsg = sTmp
            Return False
        Finally
            If oServer.GetConnectionState(True) = ConnectionState.Open Then

                oServer.Disconnect()
            End If
        End Try
    End Function
    Public Sub New()
        MyBase.new()
    End Sub
End Class
