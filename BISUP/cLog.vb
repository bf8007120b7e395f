Imports System

Public Class cLog
    Private _pathLog As String
    Public Property pathLog As String
        Get
            Return _pathLog
        End Get
        Set(ByVal value As String)
            _pathLog = value
        End Set
    End Property
    ''' <summary>
    ''' Creates the log directory if needed. The file name is sName plus a timestamp to the second,
    ''' so two logs with the same name started in the same second share a file.
    ''' </summary>
    Sub New(ByVal sName As String, ByVal dirLog As String)
        If Not System.IO.Directory.Exists(dirLog) Then System.IO.Directory.CreateDirectory(dirLog)
        _pathLog = dirLog + "\" & sName & DateTime.Now.ToString("_yyyyMMdd_HHmmss") + ".log"
    End Sub
    Sub Write(ByVal sNote As String)
        Dim fs As System.IO.FileStream = Nothing
        Dim sw As System.IO.StreamWriter = Nothing
        Try
            ' The file is reopened in Append mode for every call and created if missing.
            ' FileShare.Write lets other writers append at the same time.
            fs = New System.IO.FileStream(_pathLog, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
            sw = New System.IO.StreamWriter(fs)
            ' Any exception is swallowed, so a failure to log never interrupts the caller; the
            ' entry is simply lost.
            sw.WriteLine(sNote)
        Catch ex As Exception
        Finally
            If sw IsNot Nothing Then sw.Close()
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Sub
    Sub WriteTitle(ByVal sTitle As String)
        Dim fs As System.IO.FileStream = Nothing
        Dim sw As System.IO.StreamWriter = Nothing
        Try
            fs = New System.IO.FileStream(_pathLog, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Write)
            sw = New System.IO.StreamWriter(fs)
            ' Frames the title between two dashed lines so section starts stand out in the log.
            sw.WriteLine("---------------------------------")
            sw.WriteLine("    " & sTitle)
            sw.WriteLine("---------------------------------")
        Catch ex As Exception
        Finally
            If sw IsNot Nothing Then sw.Close()
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Sub
End Class
