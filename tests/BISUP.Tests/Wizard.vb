Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports BI_SUP
Imports BI_SUP.cCom

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the wizard pages the way frmMain does: its Load has put the start arguments
''' (mode, plan, installation folder) into cCom, and its timer runs cCom.Main and shows
''' lstForms(0). Each test runs on its own UI thread (My.Forms keeps one set of pages per thread).
''' </summary>
Friend Module Wizard
    Private ReadOnly madeDirs As New List(Of String)

    Friend Sub OnUiThread(ByVal body As Action)
        Dim err As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    body()
                                Catch ex As Exception
                                    err = ex
                                Finally
                                    CloseAll()
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        For Each d As String In madeDirs
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
        madeDirs.Clear()
        If err IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(err).Throw()
    End Sub

    ''' <summary>A new empty installation folder, as frmMain_Load keeps it (with a trailing "\").</summary>
    Friend Function NewInstallDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "bisup_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        madeDirs.Add(d)
        Return d & "\"
    End Function

    ''' <summary>What frmMain_Load sets from "mode plan dir", then frmMain's timer.</summary>
    Friend Sub Start(ByVal mode As String, ByVal plan As String, ByVal installDir As String)
        lstForms.Clear()
        lstSQL.Clear()
        lstIIS.Clear()
        gcurInd = 0
        gStartIndStatus = 0
        gCancelStart = False
        gInstallPlan = "111111"
        gModifyPlan = "111111"
        gModeInstallation = mode
        gIsNewInstall = (mode = "1")
        If mode = "2" Then gModifyPlan = plan Else gInstallPlan = plan
        gInstallDir = installDir
        Main(New ProgressBar())
        lstForms(0).Show()
        Application.DoEvents()
    End Sub

    Friend Function CurrentPage() As Form
        Return lstForms(gcurInd)
    End Function

    Friend Sub Click(ByVal page As Form, ByVal buttonName As String)
        DirectCast(page.Controls.Find(buttonName, True)(0), Button).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Answers the next message box with the given button, from a timer that runs inside the
    ''' box's modal loop; returns the box's caption and text once it has been answered.
    ''' </summary>
    Friend Function AnswerMessageBox(ByVal answer As DialogResult) As List(Of String)
        Dim seen As New List(Of String)
        Dim tmr As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                     If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                                         tmr.Stop()
                                         seen.Add(f.Text)
                                         Dim fText As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                         If fText IsNot Nothing Then seen.Add(CStr(fText.GetValue(f)))
                                         f.DialogResult = answer
                                         Return
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        Return seen
    End Function

    Private Sub CloseAll()
        gCancelStart = True
        For Each f As Form In lstForms.ToList()
            If Not f.IsDisposed Then f.Dispose()
        Next
        lstForms.Clear()
    End Sub

    ''' <summary>The IIS set-up key that cCom.IsIIS7 reads (what stubs/IIS/setup.sh sets).</summary>
    Friend Sub EnsureIisKey()
        Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Microsoft\InetStp")
            If k.GetValue("MajorVersion") Is Nothing Then k.SetValue("MajorVersion", 7)
        End Using
    End Sub
End Module
