''' <summary>
''' Installs a product folder by copying SourcePath over an install location, keeping a backup so a
''' failed copy can be undone. Create picks one of two flows from IsPathChanged. One flow backs up
''' Path to BackupPath, clears Path and copies the source into it. The other clears PathChanged and
''' copies the source there. Both flows record progress in m_bitStage, which Rollback reads, so
''' Rollback must run on the same instance after Create. Errors go to clsInstall.ErrMsg and the
''' shared log, and the shared cCom.gCancelStart flag is both polled for cancellation and raised
''' when the main copy fails.
''' </summary>
Public Class cETL
    ''' <summary>
    ''' Bit 0 is set once the install folder has been backed up and deleted (or, when deploying to
    ''' PathChanged, once that folder has been cleared), bit 1 once the fresh copy has finished.
    ''' Rollback does nothing unless bit 0 is set.
    ''' </summary>
    Dim m_bitStage As New BitArray(2, False)
    
    ''' <summary>
    ''' When True, Create and Rollback clear and refill PathChanged and do not delete Path; when
    ''' False they replace the contents of Path in place.
    ''' </summary>
    Public Property IsPathChanged() As Boolean
    Public Property PathChanged() As String
    Public Property Path() As String
    Public Property SourcePath() As String
    Public Property BackupPath() As String
    Public Function Create(ByRef clsInstall As cInstall) As Boolean
        If (IsPathChanged) Then
            Return CreateChanged(clsInstall)
        Else
            Return CreateNotChanged(clsInstall)
        End If
    End Function
    ''' <summary>
    ''' Returns True only when the source exists, the old backup and Path were deleted, Path was
    ''' backed up if present, and the full source copy finished with gCancelStart still clear.
    ''' </summary>
    Private Function CreateNotChanged(ByRef clsInstall As cInstall) As Boolean
        Dim bCopyOk As Boolean = False
        Dim sErr, sSourcePath, sPath, sBackupPath As String
        sSourcePath = SourcePath
        sPath = Path
        sBackupPath = BackupPath
        'start backup path
        Dim i As Integer = 0
        Try
            If (Not IO.Directory.Exists(sSourcePath)) Then

                sErr = "Source Directory " & sSourcePath & " does not exist"
                clsInstall.ErrMsg = sErr
                cCom.clsLog.Write(sErr)

                Return False

            End If

            'Delete backup before start installation
            If Not (cCom.clsCopy.DeleteDir(clsInstall, sBackupPath, i)) Then
                sErr = "Can not delete " & sBackupPath
                clsInstall.ErrMsg = sErr
                cCom.clsLog.Write(sErr)

                Return False
            Else
                sErr = "Delete " & sBackupPath
                cCom.clsLog.Write(sErr)
            End If

            'Backup cancel -> rollback=none
            If (cCom.gCancelStart) Then Return False


            ' Cancelling up to this point returns False with bit 0 still clear, so a later
            ' Rollback does nothing and the install folder keeps its old contents.
            i = 0
            If (cCom.gCancelStart) Then Return False
            ' Path may not exist on a first install; then no backup is taken and BackupPath stays
            ' deleted, so a later Rollback returns False because its restore source is missing.
            If (IO.Directory.Exists(sPath)) Then
                cCom.clsLog.Write("Backup " & sPath & " to " & sBackupPath)
                
                Try
                    ' AllDialogs shows the shell progress dialog and error prompts; a failure or
                    ' user cancel there surfaces as an exception, caught below.
                    My.Computer.FileSystem.CopyDirectory(sPath, sBackupPath, FileIO.UIOption.AllDialogs)

                Catch ex As Exception
                    sErr = "Can not copy " & sPath & " to " & sBackupPath & " : " & ex.Message
                    clsInstall.ErrMsg = sErr
                    cCom.clsLog.Write(sErr)

                    Return False
                End Try

            End If

            ' Path is cleared before the fresh copy so the copy below does not merge new files
            ' with old ones.
            If Not (cCom.clsCopy.DeleteDir(clsInstall, sPath, i)) Then
                sErr = "Can not delete " & sPath
                clsInstall.ErrMsg = sErr
                cCom.clsLog.Write(sErr)

                Return False
            Else
                sErr = "Delete " & sPath
                cCom.clsLog.Write(sErr)
            End If



            ' The install folder is gone from here on, so Rollback will now act: it deletes Path
            ' and copies BackupPath back.
            m_bitStage(0) = True

            If (cCom.gCancelStart) Then Return False

            sErr = "Copy " & sSourcePath & " to " & sPath
            cCom.clsLog.Write(sErr)

            '********************ok***************
            Try
                ' Progress is reported only as 0 before and 100 after, because CopyDirectory
                ' blocks until the whole tree is copied; SetCan is given False before the copy and
                ' True only after it succeeds.
                clsInstall.SetMsg(sErr, 0)
                clsInstall.SetCan(False)
                My.Computer.FileSystem.CopyDirectory(sSourcePath, sPath, FileIO.UIOption.AllDialogs)
                clsInstall.SetMsg(sErr, 100)
                bCopyOk = True
                clsInstall.SetCan(True)
                m_bitStage(1) = True

            Catch ex As Exception
                bCopyOk = False
                sErr = "Can not copy " & sSourcePath & " to " & sPath
                clsInstall.ErrMsg = sErr
                sErr = sErr & " : " & ex.Message
                cCom.clsLog.Write(sErr)

                ' Raising the shared flag makes the check below fail and is visible to any other
                ' code reading gCancelStart; Rollback is not called here, only from the outer
                ' handler.
                cCom.gCancelStart = True
            End Try
            If (Not bCopyOk) Or cCom.gCancelStart Then
                cCom.clsLog.Write(clsInstall.ErrMsg)

                Return False
            End If
            Return True

        Catch ex As Exception
            ' Exceptions escaping the inner handlers, such as from DeleteDir, end here; Rollback
            ' then restores only if bit 0 was already set.
            cCom.clsLog.Write("CreateNotChanged : " & ex.Message)
            clsInstall.ErrMsg = "CreateNotChanged : " & ex.Message

            Rollback(clsInstall)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' No backup is taken in this flow: PathChanged is cleared and refilled from the source, and
    ''' Path is not modified. Early exits return Nothing, which converts to False.
    ''' </summary>
    Private Function CreateChanged(ByRef clsInstall As cInstall) As Boolean
        Dim bCopyOk As Boolean = False
        Dim sErr, sSourcePath, sPath, sPathChanged As String
        sSourcePath = SourcePath
        sPathChanged = PathChanged
        sPath = Path
        Dim i As Integer = 0

        If Not (IO.Directory.Exists(sSourcePath)) Then
            sErr = "Source Directory " & sSourcePath & " does not exist"
            clsInstall.ErrMsg = sErr
            cCom.clsLog.Write(sErr)

            Return Nothing
        End If


        If Not (cCom.clsCopy.DeleteDir(clsInstall, sPathChanged, i)) Then
            sErr = "Can not delete " & sPathChanged
            clsInstall.ErrMsg = sErr
            cCom.clsLog.Write(sErr)

            Return Nothing
        Else
            sErr = "Delete " & sPathChanged
            cCom.clsLog.Write(sErr)
        End If
        ' Bit 0 is set right after PathChanged is cleared, so a cancel or failed copy after this
        ' point lets Rollback act.
        m_bitStage(0) = True

        If (cCom.gCancelStart) Then Return Nothing

        If (cCom.gCancelStart) Then
            cCom.clsLog.Write("Rollback Register because UnReg failed in " & sPath)

            Return Nothing
        End If
        sErr = "Copy " & sSourcePath & " to " & sPathChanged
        cCom.clsLog.Write(sErr)

        '********************ok***************

        Try
            clsInstall.SetMsg(sErr, 0)
            clsInstall.SetCan(False)
            My.Computer.FileSystem.CopyDirectory(sSourcePath, sPathChanged, FileIO.UIOption.AllDialogs)
            clsInstall.SetMsg(sErr, 100)
            bCopyOk = True
            clsInstall.SetCan(True)

        Catch ex As Exception
            bCopyOk = False
            sErr = "Can not copy " & sSourcePath & " to " & sPathChanged
            clsInstall.ErrMsg = sErr
            sErr = sErr & " : " & ex.Message
            cCom.clsLog.Write(sErr)

            cCom.gCancelStart = True
        End Try

        i = 0

        If (Not bCopyOk) Or cCom.gCancelStart Then
            cCom.clsLog.Write(clsInstall.ErrMsg)
            ' In this mode Rollback deletes PathChanged only when Path still exists; otherwise it
            ' returns False and the partial copy stays.
            Rollback(clsInstall)

            Return Nothing
        End If


        sErr = "Copy " & sSourcePath & " to " & sPathChanged
        cCom.clsLog.Write(sErr)
        Return True


    End Function


    ''' <summary>
    ''' Makes a standalone backup beside the install folder via clsCopy.CopyDir, reading Path from
    ''' the shared cCom.clsETL instance rather than from Me, and also saves the ini file into it.
    ''' </summary>
    Public Function Backup(ByRef clsInstall As cInstall) As Boolean
        Dim sPath, sDest As String
        sPath = cCom.clsETL.Path
        cCom.clsLog.Write("Backup " & sPath)
        '1. Xu ly ket thuc bang dau "\" (i.e PATH)
        If sPath.EndsWith("\") Then
            ' Trimming the trailing separator keeps the backup a sibling folder: C:\App\ becomes
            ' C:\App, so sDest is C:\App_back rather than C:\App\_back inside the folder being
            ' copied.
            sPath = sPath.Substring(0, sPath.Length - 1)
        End If

        If (IO.Directory.Exists(sPath)) Then
            '2. Xac dinh thu muc backup
            sDest = sPath & "_back"
            '3. Xoa thu muc _back cu
            Dim i As Integer = 0
            If (cCom.clsCopy.DeleteDir(clsInstall, sDest, i)) Then

                '4. Copy sang thu muc moi
                i = 0
                If Not (cCom.clsCopy.CopyDir(clsInstall, sPath, sDest, i, "Copy ", False)) Then
                    cCom.clsLog.Write(clsInstall.ErrMsg)
                    Return False
                Else
                    ' The ini copy overwrites any file of that name already copied from Path; And
                    ' evaluates both existence checks before testing the result.
                    If (IO.File.Exists(cCom.clsIni.GetIniSuppPath()) And IO.Directory.Exists(sDest)) Then
                        IO.File.Copy(cCom.clsIni.GetIniSuppPath(), sDest & "\" & cCom.gIniName, True)
                    End If

                    Return True
                End If
            Else
                ' False when the old _back folder cannot be deleted; nothing is copied in that
                ' case.
                Return False
            End If
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Deletes the folder named by cCom.clsETL.Path, retrying DeleteDir once if the first attempt
    ''' fails; returns False if the folder does not exist or both attempts fail.
    ''' </summary>
    Public Function Remove(ByRef clsInstall As cInstall) As Boolean
        Dim sPath As String
        sPath = cCom.clsETL.Path
        cCom.clsLog.Write("Remove " & sPath)
        If (IO.Directory.Exists(sPath)) Then
            Dim i As Integer
            i = 0
            
            If (cCom.clsCopy.DeleteDir(clsInstall, sPath, i)) Then
                cCom.clsLog.Write(clsInstall.ErrMsg)
                Return True

            Else
                ' The retry passes i as left by the first call, without resetting it to 0.
                If (cCom.clsCopy.DeleteDir(clsInstall, sPath, i)) Then
                    cCom.clsLog.Write(clsInstall.ErrMsg)
                    Return True
                Else
                    Return False
                End If
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Undoes a Create on this instance; it does nothing unless bit 0 is set and the restore source
    ''' exists, which is Path in changed mode and BackupPath otherwise.
    ''' </summary>
    Public Function Rollback(ByRef clsInstall As cInstall) As Boolean
        Dim sPath, sDest, sErr, sMsg As String

        sMsg = "Rollback "
        If (IsPathChanged) Then
            sDest = Path
        Else
            'copy _back to path
            sDest = Me.BackupPath
        End If
        If Not (m_bitStage(0)) Then
            Return False
        End If
        cCom.clsLog.Write("Rollback " & sDest)
        Dim i As Integer
        If IO.Directory.Exists(sDest) Then
            If (IsPathChanged) Then
                '*****************
                'delete path changed
                '*****************
                sPath = PathChanged

                ' In changed mode only PathChanged is deleted and Path itself is left as it is.
                If Not (cCom.clsCopy.DeleteDir(clsInstall, sPath, i)) Then
                    sErr = "Can not delete Changed Directory " & sPath
                    clsInstall.ErrMsg = sErr
                    cCom.clsLog.Write(sErr)
                    Return False
                End If
            Else

                '*****************
                'delete path
                '*****************
                sPath = Path

                i = 0
                If Not (cCom.clsCopy.DeleteDir(clsInstall, sPath, i)) Then
                    sErr = "Can not delete Directory " & sPath
                    clsInstall.ErrMsg = sErr
                    cCom.clsLog.Write(sErr)
                    Return False
                End If

                '*****************
                'copy _back to path
                '*****************
                i = 0
                ' Copies BackupPath back into the emptied Path; True only if both the delete above
                ' and this copy succeed.
                If Not (cCom.clsCopy.CopyDir(clsInstall, sDest, sPath, i, sMsg, False)) Then
                    cCom.clsLog.Write(clsInstall.ErrMsg)
                    Return False
                Else
                    Return True
                End If
            End If
        Else
            Return False
        End If

    End Function

End Class
