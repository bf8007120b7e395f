' Runs the selected install, modify, upgrade, uninstall or full-uninstall work on a background
' thread while the form shows progress. Load creates the two delegates and a cInstall bound to the
' form, records the start time, starts the worker thread on Install and starts the timer. Install
' removes the components flagged in gRemovePlan and creates those flagged in gInstallPlan. If
' creation fails it rolls back; if it succeeds it writes the ini. The timer polls the thread, then
' reports the collected errors, records completion and exits the application.
Imports System.IO
Public Class frmInstallation
    ''' <summary>
    ''' Delegate fields are set in Load before the worker starts, so they are Nothing until then;
    ''' they are public so holders of the form, such as the cInstall built with Me, can reach them.
    ''' </summary>
    Public SetMsg As d_SetMsg
    Public SetCan As d_SetCan

    Public Delegate Sub d_SetMsg(ByVal sLbl As String, ByVal iPrb As Integer)
    Public Delegate Sub d_SetCan(ByVal bEnable As Boolean)

    ''' <summary>
    ''' Sets the status label and progress bar and repaints both at once; as WinForms controls they
    ''' must be touched on the UI thread, and iPrb must lie within the bar's Minimum and Maximum or
    ''' setting Value throws.
    ''' </summary>
    Public Sub SetMsg1(ByVal sLbl As String, ByVal iPrb As Integer)
        lblInstall.Text = sLbl
        lblInstall.Refresh()
        pbInstall.Value = iPrb
        pbInstall.Refresh()
    End Sub

    ''' <summary>
    ''' Enables or disables the cancel button and the control box together, so neither route to
    ''' closing stays open while the other is blocked.
    ''' </summary>
    Public Sub SetCan1(ByVal bEnable As Boolean)
        btnCancel.Enabled = bEnable
        Me.ControlBox = bEnable
    End Sub
    ''' <summary>
    ''' Worker thread running Install; the timer and FormClosing test IsAlive to decide whether the
    ''' work is still going.
    ''' </summary>
    Dim thI As System.Threading.Thread
    ''' <summary>
    ''' Shared between the worker, which appends to ErrMsg, and the timer, which reads ErrMsg once
    ''' the thread has ended.
    ''' </summary>
    Dim _clsInstall As cInstall
    Dim ErrMsg As String

    Dim m_StartTime As Date


    ''' <summary>
    ''' Each character of gRemovePlan flags a component: 1 DWH, 2 Cyrefen and 3 OLAP in lstSQL, 4
    ''' ETL and 5 IIS. Unlike Install_Create, a failure does not stop the loop, so every flagged
    ''' component is attempted and False means at least one failed. The plan string needs six
    ''' characters or Substring throws.
    ''' </summary>
    Private Function Install_Remove(ByRef clsInstall As cInstall) As Boolean
        Install_Remove = True

        Dim sql As cSQL
        Dim olap As cOLAP
        If gRemovePlan.Substring(0, 1) = "1" Then
        End If
        If gRemovePlan.Substring(1, 1) = "1" Then
            sql = lstSQL(1)
            If Not sql.Remove(clsInstall) Then
                Call clsLog.Write("Uninstall DataBase DWH Errors")
                Install_Remove = False
            End If
        End If
        If gRemovePlan.Substring(2, 1) = "1" Then
            sql = lstSQL(2)
            If Not sql.Remove(clsInstall) Then
                Call clsLog.Write("Uninstall DataBase Cyrefen Errors")
                Install_Remove = False
            End If
        End If
        If gRemovePlan.Substring(3, 1) = "1" Then
            ' The element at index 3 is used as a cOLAP, so it must hold that type for this
            ' assignment to succeed.
            olap = lstSQL(3)
            If Not olap.Remove(clsInstall) Then
                Call clsLog.Write("Uninstall OLAP Errors")
                Install_Remove = False
            End If
        End If
        If gRemovePlan.Substring(4, 1) = "1" Then
            If Not clsETL.Remove(clsInstall) Then
                Call clsLog.Write("Uninstall ETL Errors")
                Install_Remove = False
            End If
        End If
        If gRemovePlan.Substring(5, 1) = "1" Then
            If Not clsIIS.Remove(clsInstall) Then
                Call clsLog.Write("Uninstall IIS Errors")
                Install_Remove = False
            End If
        End If

        ' Only mode 4 deletes the supplementary ini; in mode 2 Install writes it again after the
        ' create step.
        If gModeInstallation = "4" Then 'Remove
            clsIni.RemoveIniSupp()
        End If

    End Function

    ''' <summary>
    ''' Components are created in the order 0, 2, 3, 4, 5, then 1. DWH comes last because its
    ''' First.sql refers to the other databases, OLAP and the ETL path. The first failure returns
    ''' False at once, which makes Install call Install_Rollback.
    ''' </summary>
    Private Function Install_Create(ByRef clsInstall As cInstall) As Boolean
        Dim Sqlver As Integer
        Dim Collation As String
        ' Sqlver stays 0 when component 0 is absent, and that sends the ETL step to the ETL_2008
        ' branch.
        If gaPresentPlan(0) Then
            Dim sql As cSQL
            sql = lstSQL(0)
            Sqlver = sql.VersionMajor
            Collation = sql.Collation.ToLower
        End If

        ' Creates the target folder and its BACKUP subfolder, into which each component's backup
        ' path below points.
        If gInstall_TDir <> "" Then
            If Not Directory.Exists(gInstall_TDir) Then Directory.CreateDirectory(gInstall_TDir)
            If Not Directory.Exists(gInstall_TDir & "\BACKUP") Then Directory.CreateDirectory(gInstall_TDir & "\BACKUP")
        End If

        If gInstallPlan.Substring(0, 1) = "1" Then
            Dim sql As cSQL = lstSQL(0)
            ' Modes 1 and 2 run the first-install scripts; mode 3 runs the upgrade scripts.
            If gModeInstallation = "1" Or gModeInstallation = "2" Then
                'First
                sql.SqlScriptPath = gInstallDir & gTK_Script_First_SDir
            Else
                sql.SqlScriptPath = gInstallDir & gTK_Script_Upgrade_SDir
            End If
            If Not sql.Create(clsInstall) Then
                Call clsLog.Write("Install DataBase TK Errors")
                Return False
            End If
        End If
        If gInstallPlan.Substring(2, 1) = "1" Then
            Dim sql As cSQL = lstSQL(2)
            sql.DBSourcePath = gInstallDir & gCyrefen_SDir
            sql.DBBackupPath = gInstall_TDir & "\BACKUP\CYREFEN_DB"
            sql.SqlScriptPath = gInstallDir & gCyrefen_Script_Upgrade_SDir
            If Not sql.Create(clsInstall) Then
                Call clsLog.Write("Install DataBase Cyrefen Errors")
                Return False
            End If
        End If

        If gInstallPlan.Substring(3, 1) = "1" Then
            Dim olap As cOLAP = lstSQL(3)
            olap.DBSourcePath = gInstallDir & gOLAP_SDir
            olap.DBBackupPath = gInstall_TDir & "\BACKUP\OLAP"
            ' The OLAP source is always the OLAP_2005 subfolder, whatever the SQL Server version.
            olap.DBSourcePath &= "\OLAP_2005"
            If Not olap.Create(clsInstall) Then
                Call clsLog.Write("Install OLAP Errors")
                Return False
            End If
        End If

        If gInstallPlan.Substring(4, 1) = "1" Then
            Dim path As String = gInstallDir & gETL_SDir
            ' Major version 9 is SQL Server 2005. For example, Sqlver 9 gives gInstallDir &
            ' gETL_SDir & "\ETL_2005\ETL", while 10 or 0 gives "\ETL_2008\ETL".
            If Sqlver = 9 Then
                path &= "\ETL_2005"
            Else
                path &= "\ETL_2008"
            End If
            path &= "\ETL"

            clsETL.SourcePath = path
            clsETL.BackupPath = gInstall_TDir & "\BACKUP\ETL"
            If Not clsETL.Create(clsInstall) Then
                Call clsLog.Write("Install ETL Errors")
                Return False
            End If
            ' The ETL config is adjusted only after clsETL.Create has placed the files.
            CorrectETLConfig()
        End If

        If gInstallPlan.Substring(5, 1) = "1" Then
            ' The web files are copied by a cETL instance into the IIS virtual directory path. It
            ' is kept in a field so Install_Rollback can undo the copy, and it stays Nothing if
            ' this step is never reached.
            clsIIS_COPY = New cETL
            clsIIS_COPY.SourcePath = gInstallDir & gWeb_SDir
            clsIIS_COPY.IsPathChanged = False
            clsIIS_COPY.Path = clsIIS.VD_Path
            clsIIS_COPY.BackupPath = gInstall_TDir & "\BACKUP\CYREFEN"

            If Not clsIIS_COPY.Create(clsInstall) Then
                Call clsLog.Write("Install IIS COPY Errors")
                Return False
            Else
                CorrectWebConfig()
            End If

            If Not clsIIS.Create(clsInstall) Then
                Call clsLog.Write("Install IIS Errors")
                Call clsLog.Write(clsIIS.ErrDesc)
                Return False
            Else
                ' DLLs are registered only once the IIS setup succeeded, in the folder the files
                ' were just copied to.
                clsCopy.RegDllsInFolder(clsInstall, clsIIS_COPY.Path)
            End If
        End If

        If gInstallPlan.Substring(1, 1) = "1" Then
            Dim sql As cSQL = lstSQL(1)
            sql.SqlScriptPath = gInstallDir & gDWH_Script_First_SDir
            sql.DBSourcePath = gInstallDir & gDWH_SDir
            sql.DBBackupPath = gInstall_TDir & "\BACKUP\DWH"
            sql.DBSourcePath &= "\DWH_ENGLISH"


            ' First.sql is written into the DWH job folder before the database is created.
            ' ExecSqls then runs the scripts of that same folder, First.sql included.
            If Not WriteScriptSqlDWH() Then
                clsInstall.ErrMsg += "Error Write First.sql" & vbCrLf
                Call clsLog.Write("Install Job DWH Errors")
                Return False
            End If
            If Not sql.Create(clsInstall) Then
                Call clsLog.Write("Install DataBase DWH Errors")
                Return False
            End If
            If Not sql.ExecSqls(gInstallDir & gDWH_Job_SDir, clsInstall) Then
                Call clsLog.Write("Install Job DWH Errors")
                Return False
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Rolls back every component flagged in gInstallPlan, including ones that failed before being
    ''' reached, in the same order as creation; component 0 has no rollback, and the result is
    ''' always True.
    ''' </summary>
    Private Function Install_Rollback(ByRef clsInstall As cInstall) As Boolean
        If gaPresentPlan(0) Then
            Dim sql As cSQL
            sql = lstSQL(0)
            Dim Sqlver As Integer = sql.VersionMajor
            Dim Collation As String = sql.Collation.ToLower
        End If

        If gInstallPlan.Substring(0, 1) = "1" Then
        End If
        If gInstallPlan.Substring(2, 1) = "1" Then
            Dim sql As cSQL = lstSQL(2)
            sql.Rollback(clsInstall)
        End If
        If gInstallPlan.Substring(3, 1) = "1" Then
            Dim olap As cOLAP = lstSQL(3)
            olap.Rollback(clsInstall)
        End If

        If gInstallPlan.Substring(4, 1) = "1" Then
            clsETL.Rollback(clsInstall)
        End If
        ' clsIIS_COPY is tested because it is Nothing when creation stopped before the IIS step.
        If gInstallPlan.Substring(5, 1) = "1" AndAlso clsIIS_COPY IsNot Nothing Then
            clsIIS_COPY.Rollback(clsInstall)
        End If
        If gInstallPlan.Substring(1, 1) = "1" Then
            Dim sql As cSQL = lstSQL(1)
            sql.Rollback(clsInstall)
        End If


        Return True
    End Function

    ''' <summary>
    ''' Thread entry point, taking Object to fit a parameterized thread start; the argument is the
    ''' cInstall from Load. Mode 2 removes and then creates, mode 4 only removes, modes 1 and 3 only
    ''' create, and mode 5 only makes a backup copy.
    ''' </summary>
    Private Sub Install(ByVal clsInstall As Object)
        If gModeInstallation <> "5" Then
            clsLog.WriteTitle("Install")
            clsLog.Write("InstallPlan = " & gInstallPlan)
            clsLog.Write("InstallMode = " & gModeInstallation)
        End If

        If gModeInstallation = "4" Or gModeInstallation = "2" Then
            Install_Remove(clsInstall)
        End If

        If gModeInstallation = "1" Or gModeInstallation = "2" Or gModeInstallation = "3" Then
            If Not Install_Create(clsInstall) Then
                Install_Rollback(clsInstall)
            Else
                ' After a successful mode 2 run, gModifyPlan becomes the install plan before the
                ' ini is written, and the present plan keeps the parts of the ini that were not removed.
                If gModeInstallation = "2" Then
                    ' Example: with the old PresentPlan "110100", gRemovePlan "010000" and
                    ' gaPresentPlan all False, index 0 and index 3 become True, because they were
                    ' present and not removed. Index 1 was removed and keeps its current value, so
                    ' gPresentPlan becomes "100100". Mid overwrites the single character in place,
                    ' so gPresentPlan needs six characters.
                    gInstallPlan = gModifyPlan
                    Dim sOldPresentPlan As String = clsIni.ReadValue("Plan", "PresentPlan", gPresentPlan)
                    For i As Integer = 0 To 5
                        gaPresentPlan(i) = gaPresentPlan(i) Or (sOldPresentPlan.Substring(i, 1) = "1" And gRemovePlan.Substring(i, 1) = "0")
                        Mid(gPresentPlan, i + 1, 1) = If(gaPresentPlan(i), "1", "0")
                    Next
                End If
                clsIni.WriteIni()
            End If
            'Remove all files
            Dim iProg As Integer
            ' Runs after success and after rollback alike. It deletes each subfolder of the
            ' install folder except the log folder, compared without case, and leaves files at the
            ' top level.
            For Each d As String In Directory.GetDirectories(gInstallDir)
                Dim p As String = Path.GetFileName(d).ToLower
                If p = gLog_SDir.ToLower Then
                Else
                    clsCopy.DeleteDir(clsInstall, d, iProg)
                End If
            Next
        End If

        ' Only when component 0 is flagged: the old "_back" folder is deleted first. The install
        ' folder is copied there only if that deletion succeeds, and the supplementary ini is
        ' copied in last, overwriting any copy.
        If gModeInstallation = "5" Then 'Full uninstall

            If gInstallPlan.Substring(0, 1) = "1" Then
                Dim d As String
                d = gInstallDir
                ' The trailing backslash is stripped so the suffix joins the folder name:
                ' "X\Setup\" becomes "X\Setup_back", not "X\Setup\_back".
                If d.EndsWith("\") Then d = d.Substring(0, d.Length - 1)
                If Directory.Exists(d) Then
                    Dim sBackDir As String = d & "_back"
                    Dim iProg As Integer = 0
                    If clsCopy.DeleteDir(clsInstall, sBackDir, iProg) Then
                        iProg = 0
                        If Not clsCopy.CopyDir(clsInstall, d, sBackDir, iProg, "Copy ", False) Then
                        Else
                            If File.Exists(clsIni.GetIniSuppPath) And Directory.Exists(sBackDir) Then File.Copy(clsIni.GetIniSuppPath, sBackDir & "\" & gIniName, True)
                        End If
                    End If
                End If

            End If
        End If

    End Sub

    Dim clsIIS_COPY As cETL

    ''' <summary>
    ''' Builds First.sql, which is the job-creation script run by ExecSqls. Each value is wrapped as
    ''' a T-SQL string literal with single quotes doubled, so a value a'b becomes 'a''b'. Each exec
    ''' line is followed by a GO batch separator, and any failure is logged and returns False.
    ''' </summary>
    Private Function WriteScriptSqlDWH() As Boolean
        Dim filestream As System.IO.FileStream = Nothing
        Dim streamwriter As System.IO.StreamWriter = Nothing
        Dim sPath As String
        sPath = gInstallDir & gDWH_Job_SDir & "\First.sql"
        Dim sConnection As String
        Dim sConnection_BI As String
        Dim sConnection_Dwh As String
        Dim sConnection_Olap As String
        Dim sConnection_Cyrefen As String
        Try
            Call clsLog.Write("Write First.sql " & sPath)
            Dim sPath_ETL As String
            If Not Directory.Exists(gInstallDir & gDWH_Job_SDir) Then Directory.CreateDirectory(gInstallDir & gDWH_Job_SDir)
            sPath_ETL = clsETL.Path & "\"
            sPath_ETL = "@path='" & Replace(sPath_ETL, "'", "''") & "'"

            Dim sql As cSQL = lstSQL(0)
            sConnection_BI = sql.ConnectionStringBI
            sConnection_BI = "@Oltp_Con='" & Replace(sConnection_BI, "'", "''") & "'"

            sql = lstSQL(1)
            Dim sConnection_Stg As String
            sConnection_Stg = sql.ConnectionStringBI
            sConnection_Dwh = sConnection_Stg
            sConnection_Stg = "@Stg_Con='" & Replace(sConnection_Stg, "'", "''") & "'"
            sConnection_Dwh = "@Dwh_Con='" & Replace(sConnection_Dwh, "'", "''") & "'"

            sql = lstSQL(2)
            sConnection_Cyrefen = sql.ConnectionStringBI
            sConnection_Cyrefen = "@Cyrefen_Con='" & Replace(sConnection_Cyrefen, "'", "''") & "'"


            Dim olap As cOLAP = lstSQL(3)
            sConnection_Olap = olap.ConnectionString
            sConnection_Olap = "@Olap_Con='" & Replace(sConnection_Olap, "'", "''") & "'"

            ' Parameter order is @path, @Oltp_Con, @Stg_Con, @Dwh_Con, @Olap_Con, @Cyrefen_Con;
            ' staging and DWH both carry the connection string of lstSQL(1).
            sConnection = sPath_ETL & "," & sConnection_BI & "," & sConnection_Stg & "," & sConnection_Dwh & "," & sConnection_Olap & "," & sConnection_Cyrefen


            ' FileMode.Create replaces any First.sql left by an earlier run.
            filestream = New System.IO.FileStream(sPath, FileMode.Create, FileAccess.Write, FileShare.Write)
            streamwriter = New StreamWriter(filestream, System.Text.Encoding.GetEncoding(1255))

            Dim sText As String
            sText = "exec dbo.SP_Admin_Create_TimeKeeperBI_Dwh_Job " & sConnection
            streamwriter.WriteLine(sText)
            sText = "GO"
            streamwriter.WriteLine(sText)

            sText = "exec dbo.SP_Admin_Create_TimeKeeperAPP_Job " & sConnection
            streamwriter.WriteLine(sText)
            sText = "GO"
            streamwriter.WriteLine(sText)

            sText = "exec dbo.SP_Admin_Create_TimeKeeper_Update_New_Users " & sConnection
            streamwriter.WriteLine(sText)
            sText = "GO"
            streamwriter.WriteLine(sText)


            ' These two procedures receive only the OLAP connection, and the second also the
            ' quoted OLAP database name.
            sText = "exec dbo.SP_Admin_Update_INTL_Connection_String " & sConnection_Olap
            streamwriter.WriteLine(sText)
            sText = "GO"
            streamwriter.WriteLine(sText)

            sText = "exec dbo.Sp_Alter_Olap_Connection_Proc " & sConnection_Olap & ",@OlapDBName='" & Replace(olap.Database, "'", "''") & "'"
            streamwriter.WriteLine(sText)
            sText = "GO"
            streamwriter.WriteLine(sText)

            sText = "exec dbo.SP_Admin_Create_TimeKeeper_Dwh_Clocks_Job " & sConnection
            streamwriter.WriteLine(sText)
            sText = "GO"
            streamwriter.WriteLine(sText)


            Return True
        Catch ex As Exception
            Call clsLog.Write("WriteScriptSqlDWH : " & ex.Message)
            Return False
        Finally
            ' Closing the writer flushes buffered text before the stream is closed.
            If Not streamwriter Is Nothing Then
                streamwriter.Close()
            End If
            If Not filestream Is Nothing Then filestream.Close()
        End Try
    End Function

    ''' <summary>
    ''' With gCancelStart already set, the close goes ahead without a prompt; the timer sets it
    ''' before Application.Exit so the final exit is not questioned. If the user confirms while the
    ''' worker is alive, the form stays open with cancel disabled until the timer sees the thread
    ''' end. Declining keeps the form open.
    ''' </summary>
    Private Sub frmInstallation_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not gCancelStart Then
            If MessageBox.Show(gCancel, gTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                If Not thI Is Nothing AndAlso thI.IsAlive Then
                    gCancelStart = True
                    btnCancel.Enabled = False
                    Me.ControlBox = False
                    e.Cancel = True
                Else
                    Call CancelClick()
                End If
            Else
                e.Cancel = True
            End If
        Else

        End If
    End Sub

    Private Sub frmInstallation_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = gTitle
        If gModeInstallation = "4" Then
            lblTitle.Text = "Uninstall"
        End If

        ' The delegates exist before the thread starts, so the worker never finds them unset.
        SetMsg = New d_SetMsg(AddressOf SetMsg1)
        SetCan = New d_SetCan(AddressOf SetCan1)

        _clsInstall = New cInstall(Me)
        _clsInstall.ErrMsg = ""

        m_StartTime = Now

        thI = New System.Threading.Thread(AddressOf Install)
        thI.Start(_clsInstall)

        tmr1.Start()
    End Sub

    ''' <summary>
    ''' The timer is stopped while the tick runs so a modal message box cannot let further ticks
    ''' re-enter. It restarts only while the worker is alive. Elapsed time is not zero-padded, so 1
    ''' h 2 min 5 s shows as "1:2:5".
    ''' </summary>
    Private Sub tmr1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmr1.Tick

        Dim sError As String = "You can see more information in " & clsLog.pathLog
        sError = "Do you want to see Log " & clsLog.pathLog

        tmr1.Stop()
        Dim timedif As System.TimeSpan = Now - m_StartTime
        lblElapseTime.Text = timedif.Hours.ToString & ":" & timedif.Minutes.ToString & ":" & timedif.Seconds.ToString

        If Not thI.IsAlive Then
            If gModeInstallation <> 5 Then
                If _clsInstall.ErrMsg.Trim <> "" Then
                    If MessageBox.Show(_clsInstall.ErrMsg & vbCrLf & sError, gTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                        Process.Start("notepad.exe", clsLog.pathLog)
                    End If
                Else
                End If
                clsLog.WriteTitle(gTitle & " ended " & Now.ToString("dd/MM/yyyy HH:mm:ss"))
            End If

            ' WriteCompletion receives True when the run was cancelled and False otherwise. Either
            ' way gCancelStart ends up True, so FormClosing raised by Application.Exit does not
            ' prompt.
            If gCancelStart Then
                clsIni.WriteCompletion(True)
            Else
                gCancelStart = True
                clsIni.WriteCompletion(False)
            End If
            Application.Exit()
        Else
            tmr1.Start()
        End If
    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Routed through Close so the confirmation and cancel handling in FormClosing apply.
        Me.Close()
    End Sub
End Class
