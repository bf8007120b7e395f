''' <summary>
''' One web installation step (virtual directory and/or web site), served by cIIS (IIS 6
''' metabase) or cIIS7 (IIS 7 and later).
''' </summary>
Public Interface iIIS
    Property IsNewInstallation() As Boolean
    Property ModeIIS() As Integer
    Property ErrDesc() As String
    Property Path() As String
    Property VD_Path() As String
    Property WS_Path() As String
    Property NameSiteWS() As String
    Property NameSiteVD() As String
    Property IPAddress() As String
    Property Port() As String
    Property ApplicationPoolName() As String
    Property isApplicationPool() As Boolean
    Property isDefaultUser() As Boolean
    Property AnonymousUserName() As String
    Property AnonymousUserPass() As String
    Function Create(ByRef clsInstall As cInstall) As Boolean
    Function Remove(ByRef clsInstall As cInstall) As Boolean
    Function WebSites() As List(Of String)
    Function VirDirs(ByVal siteDesc As String) As List(Of String)
End Interface
