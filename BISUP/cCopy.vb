' Copies, backs up, deletes and measures directory trees for an installer, and registers or
' unregisters COM libraries along the way. The recursive methods handle a folder's files first and
' then call themselves for each subdirectory, folding the child results into one Boolean. Most of
' them catch their own exceptions, log through cCom.clsLog and record text in the cInstall
' instance's ErrMsg. Progress goes to cInstall.SetMsg with a counter passed by reference, so
' numbering carries on across recursion levels. RegDll and UnRegDll run regsvr32.exe silently in a
' child process, with unregistration done before registration, while RegisterServer calls the
' library's export inside this process.
Imports System.IO
Public Class cCopy
    ''' <summary>
    ''' RegisterServer compares the export's return value with this constant.
    ''' </summary>
    Private Const ERROR_SUCCESS As Integer = 0

    Private Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As IntPtr) As Integer
    ''' <summary>
    ''' LoadLibraryA takes an ANSI path, so the Declare marshals the String argument to the ANSI
    ''' code page.
    ''' </summary>
    Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As IntPtr
    Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr
    ''' <summary>
    ''' CallWindowProc is used here only to call a raw function address; RegisterServer passes a
    ''' null window handle and three zero values.
    ''' </summary>
    Private Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As IntPtr, ByVal hWnd As IntPtr, ByVal Msg As Object, ByVal wParam As Object, ByVal lParam As Object) As Integer

    ''' <summary>
    ''' Loads the library, looks up DllRegisterServer or DllUnregisterServer according to bRegister,
    ''' and calls it. A library that won't load, a missing export and a nonzero result all return
    ''' True, and only the nonzero result is logged. Only an exception gives False. The Finally
    ''' block frees the module whenever it was loaded.
    ''' </summary>
    Private Function RegisterServer(ByVal DllServerPath As String, ByVal bRegister As Boolean) As Boolean
        Dim hLib As IntPtr
        Dim retVal As Integer
        Dim lpEntryPoint As IntPtr


        Dim sDllRegisterServer As String = "DllRegisterServer"
        Dim sDllUnregisterServer As String = "DllUnregisterServer"

        Try
            hLib = LoadLibrary(DllServerPath)
            If hLib = IntPtr.Zero Then
                Return True
            End If

            If bRegister Then
                lpEntryPoint = GetProcAddress(hLib, sDllRegisterServer)
            Else
                lpEntryPoint = GetProcAddress(hLib, sDllUnregisterServer)
            End If

            If lpEntryPoint = IntPtr.Zero Then
                Return True
            End If

            Dim Msg As Object = 0
            Dim wParam As Object = 0
            Dim lParam As Object = 0
            ' The export takes no arguments. CallWindowProc hands back the export's own result,
            ' where 0 means success.
            retVal = CallWindowProc(lpEntryPoint, IntPtr.Zero, Msg, wParam, lParam)
            If retVal = ERROR_SUCCESS Then
                Return True
            Else
                cCom.clsLog.Write("Error RegisterServer CallWindowProc : " & retVal.ToString & " " & DllServerPath)
                Return True
            End If
        Catch ex As Exception
            cCom.clsLog.Write("Error RegisterServer : " & DllServerPath & " " & ex.Message)
            Return False
        Finally
            ' hLib stays zero when LoadLibrary failed or threw, so FreeLibrary runs only for a
            ' loaded module.
            If hLib <> 0 Then
                FreeLibrary(hLib)
            End If
        End Try
    End Function


    ''' <summary>
    ''' Deletes sDir bottom-up: first its files, then each subdirectory by recursion, then sDir
    ''' itself only if everything below it is gone. A missing directory counts as success. A file
    ''' error does not stop the loop. It is logged, stored in ErrMsg (each error replacing the last)
    ''' and makes the result False. That keeps this directory and every parent in place, while
    ''' sibling folders are still processed.
    ''' </summary>
    Public Function DeleteDir(ByRef clsInstall As cInstall, ByVal sDir As String, ByRef iMsg As Integer) As Boolean
        Dim bRes, bResSub As Boolean
        bRes = True
        bResSub = True
        Dim sFulpath, sSubDir As String
        Try
            Dim dir As DirectoryInfo
            Dim fil As FileInfo

            If Not Directory.Exists(sDir) Then Return True
            ' Del Files
            sFulpath = "Delete " & sDir
            ' The counter rises by one per directory and stops at 100 instead of wrapping, unlike
            ' the copy methods.
            If iMsg < 100 Then
                iMsg = iMsg + 1
            End If
            clsInstall.SetMsg(sFulpath, iMsg)
            Dim files() As String = Directory.GetFiles(sDir, "*.*")
            For Each name As String In files
                Try
                    fil = New FileInfo(name)
                    ' Deleting a read-only file throws, so that flag is cleared first.
                    If (fil.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                        fil.Attributes = FileAttributes.Normal
                    End If
                    fil.Delete()
                Catch ex As Exception
                    cCom.clsLog.Write("Error DeleteDir : " & ex.Message)
                    clsInstall.ErrMsg = ex.Message
                    bRes = False
                End Try
            Next

            ' Del SubFolder
            Dim dirs As String() = Directory.GetDirectories(sDir)
            For Each name1 In dirs
                sSubDir = name1
                bResSub = DeleteDir(clsInstall, sSubDir, iMsg)
                ' The recursive call runs before the And is evaluated, so every subdirectory is
                ' attempted even after an earlier one fails.
                bRes = bRes And bResSub
            Next
            If bRes Then
                dir = New DirectoryInfo(sDir)
                ' Resetting the attributes drops read-only or hidden flags that would block
                ' removal. Delete is non-recursive and succeeds only because the contents were
                ' already removed.
                dir.Attributes = FileAttributes.Directory Or FileAttributes.Archive
                dir.Delete()
            End If

            Return bRes
        Catch ex As Exception
            cCom.clsLog.Write("Error DeleteDir : " & ex.Message)
            clsInstall.ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the byte length of every file under sDir, recursively, to iSize. It never resets iSize,
    ''' so the caller starts it at 0. Example: files of 100 and 200 bytes plus a subfolder holding
    ''' 50 bytes add 350. A missing directory adds nothing and returns True. An exception returns
    ''' False, and the bytes already counted stay in iSize.
    ''' </summary>
    Public Function GetSizeDir(ByVal sDir As String, ByRef iSize As Long) As Boolean
        Dim bRes As Boolean
        Dim sSubDir As String
        bRes = True
        Try
            If Not Directory.Exists(sDir) Then Return True

            ' Compute Size Files
            Dim fil As FileInfo

            Dim sFiles() As String = Directory.GetFiles(sDir, "*.*")
            For Each name As String In sFiles
                fil = New FileInfo(name)
                iSize = iSize + fil.Length
            Next

            ' Compute Size Sub Dir
            Dim dirs As String() = Directory.GetDirectories(sDir)
            For Each dir1 In dirs
                sSubDir = dir1
                ' The recursive call comes first, so every subdirectory is still summed after a
                ' failure.
                bRes = GetSizeDir(sSubDir, iSize) And bRes
            Next

            Return bRes
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Treats the text before the first volume separator as the drive name, so "C:\Apps" gives
    ''' sDrive "C", then fills total and free space in kilobytes. A path with no separator, or one
    ''' at position 0 such as a UNC path, gives False with empty or zero outputs. Exceptions are
    ''' logged and return False, and sDrive may already be set by then.
    ''' </summary>
    Public Function GetSizeDrive(ByVal sDir As String, ByRef iSizeTotal As Long, ByRef iSizeAvailable As Long, ByRef sDrive As String) As Boolean
        Dim bRes As Boolean
        bRes = True
        Try
            Dim i As Integer = sDir.IndexOf(Path.VolumeSeparatorChar)
            If i > 0 Then
                sDrive = sDir.Substring(0, i)
                Dim info As New DriveInfo(sDrive)
                ' "/" yields a Double, and CLng rounds to the nearest value with ties going to
                ' even: 1536 bytes gives 1.5 and then 2 KB, and 2560 bytes gives 2.5 and then 2
                ' KB.
                iSizeTotal = CLng(info.TotalSize / 1024)
                iSizeAvailable = CLng(info.TotalFreeSpace / 1024)
                bRes = True
            Else
                sDrive = ""
                iSizeTotal = 0
                iSizeAvailable = 0
                bRes = False
            End If

            Return bRes
        Catch ex As Exception
            cCom.clsLog.Write("GetSizeDrive : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies sDirS into sDirT recursively, creating target folders as needed and overwriting
    ''' same-named files. A missing source returns False. A failed subdirectory sets the result to
    ''' False, but the remaining ones are still copied. An exception at this level stops its loop,
    ''' appends the message plus vbCr to ErrMsg and returns False. sPrefMsg passes unchanged to
    ''' every level.
    ''' </summary>
    Public Function CopyDir(ByRef clsInstall As cInstall, ByVal sDirS As String, ByVal sDirT As String, ByRef iMsg As Integer, ByVal sPrefMsg As String, Optional ByVal isRegister As Boolean = False) As Boolean

        Try
            Dim bRes As Boolean = True
            Dim sFulpathT, sSubDirS, sSubDirT, sMsgRoot As String
            If Not Directory.Exists(sDirS) Then
                Return False
            End If
            If Not Directory.Exists(sDirT) Then
                Directory.CreateDirectory(sDirT)
            End If
            sMsgRoot = sPrefMsg


            ' Copy Files
            Dim sFiles() As String = Directory.GetFiles(sDirS, "*.*")
            For Each Fic As String In sFiles
                ' Setting Archive alone replaces all of the source file's attributes, which clears
                ' read-only, hidden and system flags on the source itself.
                File.SetAttributes(Fic, FileAttributes.Archive)
                sFulpathT = sDirT + "\" + Path.GetFileName(Fic)
                ' File.Copy without overwrite throws if the target exists, so the old target is
                ' made writable and deleted first.
                If File.Exists(sFulpathT) Then
                    File.SetAttributes(sFulpathT, FileAttributes.Archive)
                    File.Delete(sFulpathT)
                End If
                iMsg = iMsg + 1
                ' The counter wraps: 100 becomes 101 and is reset to 0, so SetMsg only ever sees 0
                ' to 100.
                If iMsg > 100 Then iMsg = 0
                clsInstall.SetMsg(sMsgRoot + Path.GetFileName(Fic), iMsg)
                ' Copy
                File.Copy(Fic, sFulpathT)
                ' Register DLL
                If isRegister Then
                    ' With isRegister set, every copied file goes through unregistration and then
                    ' registration, whatever its extension. Failures are logged and appended to
                    ' ErrMsg without a separator, but they leave the result unchanged.
                    If UnRegDll(sFulpathT) Then
                        If RegDll(sFulpathT) Then
                        Else
                            clsInstall.ErrMsg &= "error RegDll " & sFulpathT
                            cCom.clsLog.Write("Error Register DLL " & sFulpathT)
                        End If
                    Else
                        clsInstall.ErrMsg &= "error UnRegDll" & sFulpathT
                        cCom.clsLog.Write("Error UnRegister DLL " & sFulpathT)
                    End If
                End If

            Next

            ' Copy Sub Dir
            Dim dirs As String() = Directory.GetDirectories(sDirS)
            For Each d1 In dirs
                sSubDirS = d1
                sSubDirT = sDirT + "\" + Path.GetFileName(sSubDirS)

                If Not CopyDir(clsInstall, sSubDirS, sSubDirT, iMsg, sPrefMsg, isRegister) Then
                    bRes = False
                End If
            Next

            Return bRes

        Catch ex As Exception
            clsInstall.ErrMsg &= "CopyDir : " & ex.Message & vbCr
            cCom.clsLog.Write("CopyDir : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does the same copy as CopyDir, but each target file about to be replaced is first copied
    ''' into the parallel tree sDirB, replacing any older backup. Here a missing source returns
    ''' True, and the progress prefix is always "Copy ". cCom.gCancelStart is checked before each
    ''' file. When it is set, the call returns False and leaves the tree partly copied, and each
    ''' deeper call checks the flag again before its own first file.
    ''' </summary>
    Public Function CopyDir_B(ByRef clsInstall As cInstall, ByVal sDirS As String, ByVal sDirT As String, ByVal sDirB As String, ByRef iMsg As Integer, Optional ByVal isRegister As Boolean = False) As Boolean

        Try
            Dim bRes As Boolean = True
            Dim sFulpathT, sFulpathB, sSubDirS, sSubDirT, sSubDirB, sMsgRoot As String
            If Not Directory.Exists(sDirS) Then
                Return True
            End If
            If Not Directory.Exists(sDirT) Then
                Directory.CreateDirectory(sDirT)
            End If
            If Not Directory.Exists(sDirB) Then
                Directory.CreateDirectory(sDirB)
            End If
            sMsgRoot = "Copy "


            ' Copy Files
            Dim sFiles() As String = Directory.GetFiles(sDirS, "*.*")
            For Each sFicS As String In sFiles
                If cCom.gCancelStart Then Return False
                File.SetAttributes(sFicS, FileAttributes.Archive)
                sFulpathT = sDirT + "\" + Path.GetFileName(sFicS)
                sFulpathB = sDirB + "\" + Path.GetFileName(sFicS)
                ' The old backup is deleted first because File.Copy into the backup path does not
                ' overwrite.
                If File.Exists(sFulpathB) Then
                    File.SetAttributes(sFulpathB, FileAttributes.Archive)
                    File.Delete(sFulpathB)
                End If
                ' The current target is backed up and then deleted so the new copy can be written.
                ' When no target exists, no backup is made.
                If File.Exists(sFulpathT) Then
                    File.Copy(sFulpathT, sFulpathB)
                    File.SetAttributes(sFulpathT, FileAttributes.Archive)
                    File.Delete(sFulpathT)
                End If

                iMsg = iMsg + 1
                If iMsg > 100 Then iMsg = 0
                clsInstall.SetMsg(sMsgRoot + Path.GetFileName(sFicS), iMsg)
                ' Copy
                File.Copy(sFicS, sFulpathT)

                ' Register DLL
                If isRegister Then
                    ' Unlike CopyDir, this registers only .dll and .ocx files, matched
                    ' case-insensitively.
                    If sFulpathT.ToLower.EndsWith(".dll") Or sFulpathT.ToLower.EndsWith(".ocx") Then
                        If UnRegDll(sFulpathT) Then
                            If RegDll(sFulpathT) Then
                            Else
                                clsInstall.ErrMsg &= "error RegDll " & sFulpathT
                                cCom.clsLog.Write("Error Register DLL " & sFulpathT)
                            End If
                        Else
                            clsInstall.ErrMsg &= "error UnRegDll" & sFulpathT
                            cCom.clsLog.Write("Error UnRegister DLL " & sFulpathT)
                        End If
                    End If
                End If

            Next

            ' Copy Sub Dir
            Dim dirs As String() = Directory.GetDirectories(sDirS)
            For Each d1 In dirs
                sSubDirS = d1
                sSubDirT = sDirT + "\" + Path.GetFileName(sSubDirS)
                sSubDirB = sDirB + "\" + Path.GetFileName(sSubDirS)

                If Not CopyDir_B(clsInstall, sSubDirS, sSubDirT, sSubDirB, iMsg, isRegister) Then
                    bRes = False
                End If
            Next

            Return bRes

        Catch ex As Exception
            clsInstall.ErrMsg &= "CopyDir_B : " & ex.Message & vbCr
            cCom.clsLog.Write("CopyDir_B : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks the extracted tree sDirExtract, and for each .dll or .ocx found there it re-registers
    ''' the file with the same name and relative path under sDirReg. Files that are not present
    ''' under sDirReg are skipped. Each subdirectory recurses with the matching sDirReg subfolder,
    ''' and a missing one returns True at once. Register failures are logged and appended to ErrMsg
    ''' but leave the result True. Only an exception gives False, and it replaces ErrMsg.
    ''' </summary>
    Public Function RegDlls(ByRef clsInstall As cInstall, ByVal sDirReg As String, ByVal sDirExtract As String) As Boolean
        Dim bRes As Boolean


        Try
            If Not Directory.Exists(sDirReg) Then
                Return True
            End If
            Dim sMsgRoot As String = "Register "
            ' This local counter restarts at 0 in every call, recursive ones included, and runs 1
            ' to 100 and then back to 0. For example, the 101st file in one folder reports 0.
            Dim iMsgCount As Integer = 0
            bRes = True
            ' The existence check covers sDirReg only. A missing sDirExtract makes GetFiles throw,
            ' which ends in the Catch with False.
            Dim sFiles() As String = Directory.GetFiles(sDirExtract, "*.*")
            For n As Integer = 0 To sFiles.Length - 1
                If sFiles(n).ToLower.EndsWith(".dll") Or sFiles(n).ToLower.EndsWith(".ocx") Then
                    Dim sDllName As String = Path.GetFileName(sFiles(n))
                    Dim spath As String = sDirReg + "\" + sDllName
                    If File.Exists(spath) Then
                        If iMsgCount < 100 Then
                            iMsgCount = iMsgCount + 1
                        Else
                            iMsgCount = 0
                        End If
                        clsInstall.SetMsg(sMsgRoot & spath, iMsgCount)

                        If UnRegDll(spath) Then
                            If RegDll(spath) Then
                            Else
                                clsInstall.ErrMsg &= "error RegDll " + spath
                                cCom.clsLog.Write("Error Register DLL " & spath)
                            End If
                        Else
                            clsInstall.ErrMsg &= "error UnRegDll" + spath
                            cCom.clsLog.Write("Error UnRegister DLL " & spath)
                        End If

                    End If
                End If
            Next

            Dim dirs() As String = Directory.GetDirectories(sDirExtract)
            For Each name1 In dirs
                Dim sSubDir As String = Path.GetFileName(name1)
                Dim sSubDirF As String = sDirReg & "\" & sSubDir
                If Not RegDlls(clsInstall, sSubDirF, name1) Then
                    bRes = False
                End If
            Next

            Return bRes
        Catch ex As Exception
            clsInstall.ErrMsg = ex.Message
            cCom.clsLog.Write("RegDlls : " & ex.Message)
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Re-registers each .dll or .ocx lying directly in sDirReg, without recursion. RegDll runs
    ''' only when UnRegDll returned True, and neither outcome affects the result. The method
    ''' therefore returns True unless listing the files or reporting progress throws.
    ''' </summary>
    Public Function RegDllsInFolder(ByRef clsInstall As cInstall, ByVal sDirReg As String) As Boolean
        Dim bRes As Boolean


        Try
            If Not Directory.Exists(sDirReg) Then
                Return True
            End If
            Dim sMsgRoot As String = "Register "
            Dim iMsgCount As Integer = 0
            bRes = True
            Dim sFiles() As String = Directory.GetFiles(sDirReg, "*.*")
            For Each sFname As String In sFiles
                If sFname.ToLower.EndsWith(".dll") Or sFname.ToLower.EndsWith(".ocx") Then
                    If iMsgCount < 100 Then
                        iMsgCount = iMsgCount + 1
                    Else
                        iMsgCount = 0
                    End If
                    clsInstall.SetMsg(sMsgRoot + sFname, iMsgCount)
                    If UnRegDll(sFname) Then
                        If RegDll(sFname) Then
                        Else
                        End If
                    End If
                End If
            Next

            Return bRes
        Catch ex As Exception
            clsInstall.ErrMsg = ex.Message
            cCom.clsLog.Write("RegDlls : " & ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Silently unregisters each .dll or .ocx lying directly in sDirReg, without recursion.
    ''' Individual outcomes are ignored, so the result is True unless an exception occurs.
    ''' </summary>
    Public Function UnRegDlls(ByRef clsInstall As cInstall, ByVal sDirReg As String) As Boolean
        Dim bRes As Boolean


        Try
            If Not Directory.Exists(sDirReg) Then
                Return True
            End If
            Dim sMsgRoot As String = "UnRegister "
            Dim iMsgCount As Integer = 0
            bRes = True
            Dim sFiles() As String = Directory.GetFiles(sDirReg, "*.*")
            For n As Integer = 0 To sFiles.Length - 1
                If sFiles(n).ToLower.EndsWith(".dll") Or sFiles(n).ToLower.EndsWith(".ocx") Then
                    Dim sDllName As String = Path.GetFileName(sFiles(n))
                    Dim spath As String = sDirReg + "\" + sDllName
                    ' The File.Exists check skips a file that is gone by the time its turn comes.
                    If File.Exists(spath) Then
                        If iMsgCount < 100 Then
                            iMsgCount = iMsgCount + 1
                        Else
                            iMsgCount = 0
                        End If
                        clsInstall.SetMsg(sMsgRoot + spath, iMsgCount)
                        If Not UnRegDll(spath) Then
                        End If
                    End If
                End If
            Next
            Return bRes
        Catch ex As Exception
            clsInstall.ErrMsg = ex.Message
            cCom.clsLog.Write("UnRegDlls : " & ex.Message)
            Return False
        End Try


    End Function


    ''' <summary>
    ''' True means regsvr32 exited with code 0 within the wait: 300 polls of 50 ms, about 15 s. If it
    ''' is still running, it is killed and False is returned.
    ''' </summary>
    Private Function RegDll(ByVal pathDll As String) As Boolean
        ' Runtime Method
        Dim myProcess As New System.Diagnostics.Process()

        Try
            myProcess.StartInfo.FileName = "regsvr32.exe"
            ' /s suppresses regsvr32's message boxes, so a failure shows only as a nonzero exit
            ' code. The path is quoted so that spaces in it survive.
            myProcess.StartInfo.Arguments = "/s " & Chr(34) & pathDll & Chr(34)
            myProcess.StartInfo.WindowStyle = Diagnostics.ProcessWindowStyle.Hidden
            myProcess.StartInfo.CreateNoWindow = True

            myProcess.Start()
            Dim ipos As Integer
            For ipos = 1 To 300 '15s
                If myProcess.HasExited Then
                    Exit For
                End If
                System.Threading.Thread.Sleep(50)
            Next

            If myProcess.HasExited Then
                Return myProcess.ExitCode = 0
            Else
                myProcess.Kill()
                ' Waiting after Kill makes sure the child process has ended before the method
                ' returns.
                myProcess.WaitForExit()
                cCom.clsLog.Write("RegDLL " & pathDll & " : Kill Process")
                Return False
            End If

        Catch ex As Exception
            cCom.clsLog.Write("RegDLL " & pathDll & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like RegDll with /u added, but waits at most 200 polls of 50 ms, about 10 s. It
    ''' returns True whenever regsvr32 has exited, whatever the exit code. Because of that, a
    ''' library that was never registered still lets callers go on to RegDll.
    ''' </summary>
    Private Function UnRegDll(ByVal pathDll As String) As Boolean
        ' Runtime Method
        Dim myProcess As New System.Diagnostics.Process()

        Try
            myProcess.StartInfo.FileName = "regsvr32.exe"
            myProcess.StartInfo.Arguments = "/s /u " & Chr(34) & pathDll & Chr(34)
            myProcess.StartInfo.WindowStyle = Diagnostics.ProcessWindowStyle.Hidden
            myProcess.StartInfo.CreateNoWindow = True

            myProcess.Start()
            Dim ipos As Integer
            For ipos = 1 To 200
                If myProcess.HasExited Then
                    Exit For
                End If
                System.Threading.Thread.Sleep(50)
            Next

            If myProcess.HasExited Then

                Return True

            Else
                myProcess.Kill()
                myProcess.WaitForExit()
                cCom.clsLog.Write("UnRegDLL " & pathDll & " : Kill Process")
                Return False
            End If

        Catch ex As Exception
            cCom.clsLog.Write("UnRegDLL " & pathDll & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unregisters by calling the library's own DllUnregisterServer inside this process rather than
    ''' through regsvr32. The result follows RegisterServer's rules.
    ''' </summary>
    Private Function UnRegDllInProcess(ByVal pathDll As String) As Boolean
        Return RegisterServer(pathDll, False)
    End Function

    Public Function Date2Str(ByVal sDate As String) As String
        ' dd/MM/yyyy
        ' Takes fixed positions 6-9, 3-4 and 0-1, turning dd/MM/yyyy into yyyyMMdd. The separators
        ' are not checked, and input shorter than 10 characters throws.
        Return sDate.Substring(6, 4) + sDate.Substring(3, 2) + sDate.Substring(0, 2)
    End Function
    ''' <summary>
    ''' Reverses Date2Str by turning yyyyMMdd back into dd/MM/yyyy with slash separators.
    ''' </summary>
    Public Function Str2Date(ByVal sDate As String) As String
        ' yyyyMMdd
        ' Needs at least 8 characters. Anything after the eighth is ignored.
        Return sDate.Substring(6, 2) + "/" + sDate.Substring(4, 2) + "/" + sDate.Substring(0, 4)
    End Function
End Class
