''' <summary>
''' Abstract base class that holds the connection, path, language and version settings for one
''' database, and lets derived classes implement Create and Remove, each taking a cInstall by
''' reference and returning a Boolean. ErrDesc gathers error messages rather than keeping only the
''' last one.
''' </summary>
Public MustInherit Class cDatabase


    Public Property SqlParam() As String
    Public Property TKPath() As String
    Public Property IsFirstInstallation() As Boolean
    ''' <summary>
    ''' Error Description
    ''' </summary>
    Public Property ErrDesc() As String
        Get
            ' This stays Nothing until the first assignment.
            Return _ErrDesc
        End Get
        Set(ByVal Value As String)
            ' An empty string clears the log. Any other value is appended followed by a CRLF, so
            ' setting "a" and then "b" gives "a" & vbCrLf & "b" & vbCrLf.
            If Value = "" Then
                _ErrDesc = ""
            Else
                _ErrDesc &= Value & vbCrLf
            End If
        End Set
    End Property
    Public Property ServerName() As String
    Public Property Authentication() As String
    Public Property UserName() As String
    Public Property Password() As String
    Public Property DataPath() As String
    Public Property Database() As String
    Public Property Language() As String
    Public Property Title() As String
    Public Property Mark() As String
    Public Property Index() As Integer
    Public Property DBSourcePath() As String
    Public Property DBBackupPath() As String
    Public Property SqlScriptPath() As String
    Public Property VersionMajor() As Integer
    Public Property Collation() As String
    Private _ErrDesc As String

    Public MustOverride Function Create(ByRef clsInstall As cInstall) As Boolean
    Public MustOverride Function Remove(ByRef clsInstall As cInstall) As Boolean

End Class
