' Adds, updates and removes IIS web sites and their applications through ServerManager, using
' settings put into this object's properties before Create or Remove is called. Create and Remove
' dispatch on ModeIIS to the private site and virtual directory routines. Mode 2 builds the site
' before the virtual directory and tears them down in the reverse order. Each routine opens its
' own ServerManager, edits sites, applications and pools in memory, commits once and disposes it
' in Finally. Failures return False and are reported through ErrDesc, which accumulates text, and
' through clsInstall.ErrMsg, with progress sent to clsInstall.SetMsg.
Imports Microsoft.Web.Administration

''' <summary>
''' The state is held entirely in properties, so the caller must fill names, paths, binding and pool
''' settings before calling Create or Remove; the query helpers need only ServerManager access and
''' their arguments.
''' </summary>
Public Class cIIS7
    Implements iIIS

    Private _IsNewInstallation As Boolean
    Public Property IsNewInstallation() As Boolean Implements iIIS.IsNewInstallation
        Get
            Return _IsNewInstallation
        End Get
        Set(ByVal value As Boolean)
            _IsNewInstallation = value
        End Set
    End Property

    ''' <summary>
    ''' Read by Create and Remove; it is also read inside RemoveVirDir to decide whether the pool is
    ''' removed there.
    ''' </summary>
    Private _ModeIIS As Integer ' 0 - VirtualDir, 1 - Web Site, 2 - Web Site and Virtual Dir
    Public Property ModeIIS() As Integer Implements iIIS.ModeIIS
        Get
            Return _ModeIIS
        End Get
        Set(ByVal value As Integer)
            _ModeIIS = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps a running log of errors across calls, not only the latest message.
    ''' </summary>
    Private _ErrDesc As String = ""
    Public Property ErrDesc() As String Implements iIIS.ErrDesc
        Get
            Return _ErrDesc
        End Get
        Set(ByVal value As String)
            ' Assigning an empty string is the only way to clear the log; any other value is
            ' appended with a line break, so setting "a" then "b" leaves "a" CRLF "b" CRLF.
            If value = "" Then
                _ErrDesc = ""
            Else
                _ErrDesc += value + vbCrLf
            End If
        End Set
    End Property

    Private _Path As String
    Public Property Path() As String Implements iIIS.Path
        Get
            Return _Path
        End Get
        Set(ByVal value As String)
            _Path = value
        End Set
    End Property

    Private _VD_Path As String
    Public Property VD_Path() As String Implements iIIS.VD_Path
        Get
            Return _VD_Path
        End Get
        Set(ByVal value As String)
            _VD_Path = value
        End Set
    End Property

    Private _WS_Path As String
    Public Property WS_Path() As String Implements iIIS.WS_Path
        Get
            Return _WS_Path
        End Get
        Set(ByVal value As String)
            _WS_Path = value
        End Set
    End Property

    Private _NameSiteWS As String
    Public Property NameSiteWS() As String Implements iIIS.NameSiteWS
        Get
            Return _NameSiteWS
        End Get
        Set(ByVal value As String)
            _NameSiteWS = value
        End Set
    End Property

    Private _NameSiteVD As String
    Public Property NameSiteVD() As String Implements iIIS.NameSiteVD
        Get
            Return _NameSiteVD
        End Get
        Set(ByVal value As String)
            _NameSiteVD = value
        End Set
    End Property

    Private _IPAddress As String
    Public Property IPAddress() As String Implements iIIS.IPAddress
        Get
            Return _IPAddress
        End Get
        Set(ByVal value As String)
            _IPAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text because it is concatenated directly into the binding string by CreateWebSite.
    ''' </summary>
    Private _Port As String
    Public Property Port() As String Implements iIIS.Port
        Get
            Return _Port
        End Get
        Set(ByVal value As String)
            _Port = value
        End Set
    End Property

    Private _ApplicationPoolName As String
    Public Property ApplicationPoolName() As String Implements iIIS.ApplicationPoolName
        Get
            Return _ApplicationPoolName
        End Get
        Set(ByVal value As String)
            _ApplicationPoolName = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so a named pool is used unless the caller turns it off; when False the
    ''' application goes into DefaultAppPool and ApplicationPoolName is ignored.
    ''' </summary>
    Private _isApplicationPool As Boolean = True
    Public Property isApplicationPool() As Boolean Implements iIIS.isApplicationPool
        Get
            Return _isApplicationPool
        End Get
        Set(ByVal value As Boolean)
            _isApplicationPool = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True; when False the anonymous credentials below are written both to the pool
    ''' identity and to the root virtual directory.
    ''' </summary>
    Private _isDefaultUser As Boolean = True
    Public Property isDefaultUser() As Boolean Implements iIIS.isDefaultUser
        Get
            Return _isDefaultUser
        End Get
        Set(ByVal value As Boolean)
            _isDefaultUser = value
        End Set
    End Property

    Private _AnonymousUserName As String
    Public Property AnonymousUserName() As String Implements iIIS.AnonymousUserName
        Get
            Return _AnonymousUserName
        End Get
        Set(ByVal value As String)
            _AnonymousUserName = value
        End Set
    End Property

    Private _AnonymousUserPass As String
    Public Property AnonymousUserPass() As String Implements iIIS.AnonymousUserPass
        Get
            Return _AnonymousUserPass
        End Get
        Set(ByVal value As String)
            _AnonymousUserPass = value
        End Set
    End Property

    ''' <summary>
    ''' A ModeIIS value other than 0, 1 or 2 matches no Case, so the function falls through and
    ''' returns the default False without touching IIS.
    ''' </summary>
    Public Function Create(ByRef clsInstall As cInstall) As Boolean Implements iIIS.Create
        Select Case ModeIIS
            Case 1
                Return CreateWebSite(clsInstall)
            Case 0
                Return CreateVirDir(clsInstall)
            Case 2
                ' The virtual directory is placed under NameSiteWS, so the site is created first;
                ' if that fails the directory step is skipped.
                If CreateWebSite(clsInstall) Then
                    Return CreateVirDir(clsInstall)
                Else
                    Return False
                End If
        End Select
    End Function

    ''' <summary>
    ''' Same mode values as Create; an unknown mode returns False without changes.
    ''' </summary>
    Public Function Remove(ByRef clsInstall As cInstall) As Boolean Implements iIIS.Remove
        Select Case ModeIIS
            Case 1
                Return RemoveWebSite(clsInstall)
            Case 0
                Return RemoveVirDir(clsInstall)
            Case 2
                ' The application is removed before its site; if that fails the site is left in
                ' place.
                If RemoveVirDir(clsInstall) Then
                    Return RemoveWebSite(clsInstall)
                Else
                    Return False
                End If
        End Select
    End Function

    ''' <summary>
    ''' Compares NameSiteVD with site names, not with application paths, ignoring case; any
    ''' ServerManager failure yields False with the message appended to ErrDesc.
    ''' </summary>
    Public Function ExistsNameSiteVD() As Boolean
        Dim mng As ServerManager
        Try
            mng = New ServerManager
        Catch ex As Exception
            ErrDesc = "ExistsNameSiteVB() : " & ex.Message
            Return False
        End Try

        Try
            Dim exist = False
            ' Stops at the first match; a site list with no match leaves exist False.
            For Each site In mng.Sites
                If site.Name.ToLower = NameSiteVD.ToLower Then
                    exist = True
                    Exit For
                End If
            Next
            Return exist
        Catch ex As Exception
            ErrDesc = "ExistsNameSiteVB() : " & ex.Message
            Return False
        Finally
            ' Runs after both the normal return and the error return, so the manager is released
            ' either way.
            If Not mng Is Nothing Then
                mng.Dispose()
            End If
        End Try
    End Function

#Region "Virtual Directory"
    ''' <summary>
    ''' Either repoints an existing application's root directory or builds the application
    ''' "/NameSiteVD" under site NameSiteWS, depending on the install flags; returns True on success
    ''' and False after logging on any failure.
    ''' </summary>
    Private Function CreateVirDir(ByRef clsInstall As cInstall) As Boolean
        ' Records the last step reached so the number written into ErrDesc shows where an
        ' exception occurred.
        Dim counter As Integer = 0
        clsInstall.SetMsg("Create Virtual Directory " & NameSiteVD, 0)
        Dim mng As ServerManager
        Dim ApplicationP As ApplicationPool
        Dim WebSite As Site
        Dim app As Application
        Dim vdr As VirtualDirectory

        Try
            counter = 1
            mng = New ServerManager

        Catch ex As Exception
            ErrDesc = "(CreateVirDir) " & counter.ToString & " " & ex.Message
            clsInstall.ErrMsg += "Error Create Virtual Directory " & vbCrLf
            Return False
        End Try

        Dim exist As Boolean
        Try
            ' When this is not a global new install, or this object is flagged as a new
            ' installation, only the physical path of an existing application is updated;
            ' otherwise the full creation path in the Else branch runs.
            If Not cCom.gIsNewInstall OrElse IsNewInstallation Then
                For Each site In mng.Sites
                    If site.Name.ToLower = NameSiteWS.ToLower Then
                        For Each ap In site.Applications
                            ' Application paths are matched as "/" plus the name, lowercased, so
                            ' NameSiteVD "Reports" matches "/reports".
                            If ap.GetAttributeValue("path").ToString.ToLower = "/" & NameSiteVD.ToLower Then
                                counter = 2
                                For Each vd In ap.VirtualDirectories
                                    ' Only the application's root virtual directory "/" is
                                    ' repointed to VD_Path; nested directories are left alone.
                                    If vd.Path.ToLower = "/" Then
                                        vd.PhysicalPath = VD_Path
                                        Exit For
                                    End If
                                Next
                                Exit For
                            End If
                        Next
                        Exit For
                    End If
                Next
                ' Committed even when no site or application matched, so a missing target is not
                ' reported as an error in this branch.
                mng.CommitChanges()
            Else
                exist = False
                ' WebSite is captured here for use when the application is added below; the method
                ' stops before any change if the site is missing.
                For Each site In mng.Sites
                    If site.Name.ToLower = NameSiteWS.ToLower Then
                        WebSite = site
                        exist = True
                        Exit For
                    End If
                Next
                If Not exist Then
                    ErrDesc = "Web Site " & NameSiteWS & " does not exist"
                    clsInstall.ErrMsg += "Web Site " & NameSiteWS & " does not exist" & vbCrLf
                    Return False
                End If

                clsInstall.SetMsg("Create Virtual Directory " & NameSiteVD, 50)
                ' An existing application with the same path is dropped from the in-memory site,
                ' so the one added below replaces it instead of colliding with it.
                exist = False  '--------------------  remove web application the same name of virtual dir
                For Each site In mng.Sites
                    If site.Name.ToLower = NameSiteWS.ToLower Then
                        For Each ap In site.Applications
                            If ap.GetAttributeValue("path").ToString.ToLower = "/" & NameSiteVD.ToLower Then
                                counter = 3
                                site.Applications.Remove(ap)
                                exist = False
                                Exit For
                            End If
                        Next
                        Exit For
                    End If
                Next

                ' Pools are looked up by name ignoring case; an existing pool is reused with its
                ' current runtime and pipeline settings, and only a newly created one gets the
                ' values set below.
                If isApplicationPool Then ' Applicatio Pool
                    counter = 5
                    exist = False
                    For Each ap In mng.ApplicationPools
                        If ap.Name.ToLower = ApplicationPoolName.ToLower Then
                            exist = True
                            ApplicationP = ap
                            Exit For
                        End If
                    Next
                    If Not exist Then
                        clsInstall.SetMsg("Create Application Pool " & ApplicationPoolName, 50)

                        counter = 6
                        ' New pools are configured for .NET v2.0, 32-bit workers on 64-bit
                        ' Windows, automatic start and Classic pipeline mode before being added.
                        ApplicationP = mng.ApplicationPools.CreateElement
                        ApplicationP.Name = ApplicationPoolName
                        ApplicationP.ManagedRuntimeVersion = "v2.0"
                        ApplicationP.Enable32BitAppOnWin64 = True
                        ApplicationP.AutoStart = True
                        ApplicationP.ManagedPipelineMode = ManagedPipelineMode.Classic
                        mng.ApplicationPools.Add(ApplicationP)
                    End If

                    ' The custom identity is applied to the pool whether it was just created or
                    ' already existed.
                    If Not isDefaultUser Then
                        counter = 7
                        ApplicationP.ProcessModel.IdentityType = ProcessModelIdentityType.SpecificUser
                        ApplicationP.ProcessModel.UserName = AnonymousUserName
                        ApplicationP.ProcessModel.Password = AnonymousUserPass
                    End If

                    counter = 8
                    ' WebSite is the site found earlier, so it is set whenever this point is
                    ' reached.
                    app = WebSite.Applications.CreateElement
                    app.ApplicationPoolName = ApplicationPoolName
                    app.Path = "/" & NameSiteVD
                    WebSite.Applications.Add(app)
                Else
                    counter = 9
                    app = WebSite.Applications.CreateElement
                    app.ApplicationPoolName = "DefaultAppPool"
                    app.Path = "/" & NameSiteVD
                    WebSite.Applications.Add(app)
                End If
                exist = False  'Virtual Directory
                ' Ensures the new application has exactly one root directory "/": an existing one
                ' is reused, otherwise one is created below.
                For Each vd In app.VirtualDirectories
                    If vd.Path.ToLower = "/" Then
                        vdr = vd
                        counter = 10
                        exist = True
                        Exit For
                    End If
                Next

                counter = 11
                If Not exist Then
                    vdr = app.VirtualDirectories.CreateElement
                    vdr.Path = "/"
                    app.VirtualDirectories.Add(vdr)
                End If

                counter = 12
                ' VD_Path becomes the folder served by the application.
                vdr.PhysicalPath = VD_Path
                If Not isDefaultUser Then
                    counter = 13
                    vdr.UserName = AnonymousUserName
                    vdr.Password = AnonymousUserPass
                End If

                counter = 14
                ' All edits so far live only in the ServerManager object; this single commit
                ' writes them together, so an exception before it leaves the configuration
                ' unchanged.
                mng.CommitChanges()
                clsInstall.SetMsg("Virtual Directory " & NameSiteVD & " was created", 100)
            End If
        Catch ex As Exception
            ErrDesc = "IIS7(CreateVirDir) " & counter.ToString & " " & ex.Message
            clsInstall.ErrMsg += "Error Create Virtual Directory " & vbCrLf
            Return False
        Finally
            ' Also runs on the early return taken when the site is missing.
            If Not mng Is Nothing Then
                mng.Dispose()
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Deletes the application "/NameSiteVD" from site NameSiteWS and, in virtual-directory-only
    ''' mode, its pool; a missing site or application is not treated as an error.
    ''' </summary>
    Private Function RemoveVirDir(ByRef clsInstall As cInstall) As Boolean
        Dim counter As Integer = 0
        clsInstall.SetMsg("Remove Virtual Directory " & NameSiteVD, 0)
        Dim mng As ServerManager
        Try
            counter = 1
            mng = New ServerManager
        Catch ex As Exception
            ErrDesc = "IIS7(RemoveVirDir) " & counter.ToString & " " & ex.Message
            clsInstall.ErrMsg += "Error Remove Virtual Directory " & vbCrLf
            Return False
        End Try

        Try
            clsInstall.SetMsg("Remove Virtual Directory " & NameSiteVD, 50)
            For Each site In mng.Sites
                If site.Name.ToLower = NameSiteWS.ToLower Then
                    For Each ap In site.Applications
                        If ap.GetAttributeValue("path").ToString.ToLower = "/" & NameSiteVD.ToLower Then
                            counter = 2
                            site.Applications.Remove(ap)
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next

            ' In mode 2 the pool is left for RemoveWebSite, which Remove calls next and which
            ' removes the pool itself.
            If ModeIIS = 0 Then
                If isApplicationPool Then
                    For Each ap In mng.ApplicationPools
                        If ap.Name.ToLower = ApplicationPoolName.ToLower Then
                            counter = 3
                            mng.ApplicationPools.Remove(ap)
                            Exit For
                        End If
                    Next
                End If
            End If

            counter = 4
            ' Committed even if nothing was found to remove.
            mng.CommitChanges()
            clsInstall.SetMsg("Remove Virtual Directory " & NameSiteVD, 100)
        Catch ex As Exception
            ErrDesc = "IIS7(RemoveVirDir) " & counter.ToString & " " & ex.Message
            clsInstall.ErrMsg += "Error Remove Virtual Directory " & vbCrLf
            Return False
        Finally
            If Not mng Is Nothing Then
                mng.Dispose()
            End If
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns site names with "Default Web Site" moved to the front; if enumeration fails partway,
    ''' the names collected so far are returned and ErrDesc is appended.
    ''' </summary>
    Public Function WebSites() As List(Of String) Implements iIIS.WebSites
        Dim sitesList As New List(Of String)
        Dim mng As ServerManager
        Try
            mng = New ServerManager
        Catch ex As Exception
            Dim str = ex.Message()
            ErrDesc = "WebSites() : " & ex.Message
            Return sitesList
        End Try

        Try
            For Each site In mng.Sites
                ' Exact, case-sensitive comparison; sites A, Default Web Site, B produce Default
                ' Web Site, A, B.
                If site.Name = "Default Web Site" Then
                    sitesList.Insert(0, site.Name)
                Else
                    sitesList.Add(site.Name)
                End If
            Next
        Catch ex As Exception
            Dim str = ex.Message()
            ErrDesc = "WebSites() : " & ex.Message
        Finally
            If Not mng Is Nothing Then
                mng.Dispose()
            End If
        End Try
        Return sitesList
    End Function

    ''' <summary>
    ''' Case-insensitive lookup of a site by name; returns False both when it is absent and when
    ''' ServerManager cannot be created.
    ''' </summary>
    Public Function IsWebSiteExists(ByVal siteDesc As String) As Boolean
        Dim exists As Boolean = False
        Dim mng As ServerManager
        Try
            mng = New ServerManager
        Catch ex As Exception
            Dim str = ex.Message()
            ErrDesc = "IsWebSiteExists : " & ex.Message
            Return False
        End Try

        Try
            ' Stops at the first matching name; if enumeration throws, whatever exists held at
            ' that point is returned.
            For Each site In mng.Sites
                If site.Name.ToLower = siteDesc.ToLower Then
                    exists = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            Dim str = ex.Message()
            ErrDesc = "IsWebSiteExists : " & ex.Message
        End Try
        Return exists
    End Function

    ''' <summary>
    ''' Lists the application paths of the first site whose name matches siteDesc ignoring case,
    ''' excluding the root "/"; results keep their leading slash, such as "/reports".
    ''' </summary>
    Public Function VirDirs(ByVal siteDesc As String) As List(Of String) Implements iIIS.VirDirs
        Dim virDirList As New List(Of String)
        Dim mng As ServerManager
        Try
            mng = New ServerManager
        Catch ex As Exception
            Dim str = ex.Message()
            ErrDesc = "IIS7(VirDirs()) : " & ex.Message
            Return virDirList
        End Try

        Try
            For Each site In mng.Sites
                If site.Name.ToLower = siteDesc.ToLower Then
                    For Each app In site.Applications
                        ' The root application is the site itself, so it is left out of the list.
                        If app.Path <> "/" Then
                            virDirList.Add(app.Path)
                        End If
                    Next
                    Exit For
                End If
            Next
        Catch ex As Exception
            Dim str = ex.Message()
            ErrDesc = "IIS7(VirDirs()) : " & ex.Message
        End Try
        Return virDirList
    End Function

    ''' <summary>
    ''' virDirName is given without the leading slash, which is added for the comparison, so
    ''' "Reports" matches "/reports".
    ''' </summary>
    Public Function IsVirDirExists(ByVal siteDesc As String, ByVal virDirName As String) As Boolean
        Dim exists As Boolean = False
        Dim mng As ServerManager
        Try
            mng = New ServerManager
        Catch ex As Exception
            Dim str = ex.Message()
            ErrDesc = "IIS7(IsVirDirExists) : " & ex.Message
            Return False
        End Try

        Try
            For Each site In mng.Sites
                If site.Name.ToLower = siteDesc.ToLower Then
                    For Each app In site.Applications
                        ' Only applications are checked; plain virtual directories inside an
                        ' application are not counted.
                        If app.Path.ToLower = "/" & virDirName.ToLower Then
                            exists = True
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
        Catch ex As Exception
            Dim str = ex.Message()
            ErrDesc = "IIS7(IsVirDirExists) : " & ex.Message
        End Try
        Return exists
    End Function
#End Region

#Region "Web Site"
    ''' <summary>
    ''' Either updates the physical path of an existing site or recreates site NameSiteWS with a
    ''' fresh id, an http binding, a root application and a root directory, committing once; returns
    ''' False after logging on failure.
    ''' </summary>
    Private Function CreateWebSite(ByRef clsInstall As cInstall) As Boolean
        Dim counter As Integer = 0
        Dim id As Integer
        clsInstall.SetMsg("Create Web Site " & NameSiteWS, 0)
        Dim mng As ServerManager
        Dim ApplicationP As ApplicationPool
        Dim newSite As Site
        Dim app As Application
        Dim vdr As VirtualDirectory
        Try
            counter = 1
            mng = New ServerManager
        Catch ex As Exception
            clsInstall.ErrMsg += "Error Create Web Site " & vbCrLf
            ErrDesc = "IIS7(CreateWebSite) " & counter.ToString & " " & ex.Message
            Return False
        End Try

        Dim exist As Boolean
        Try
            ' Same flag test as in CreateVirDir: an update-only run touches just the site's
            ' physicalPath attribute and commits even if no site matched.
            If Not cCom.gIsNewInstall OrElse IsNewInstallation Then
                For Each site In mng.Sites
                    If site.Name.ToLower = NameSiteWS.ToLower Then
                        counter = 2
                        site.SetAttributeValue("physicalPath", WS_Path)
                        Exit For
                    End If
                Next
                mng.CommitChanges()
            Else                                                            ' Create Web Site
                ' A site with the same name is removed first, so the new site replaces it rather
                ' than duplicating the name.
                For Each website In mng.Sites
                    If website.Name.ToLower = NameSiteWS.ToLower Then
                        counter = 3
                        mng.Sites.Remove(website)
                        Exit For
                    End If
                Next

                clsInstall.SetMsg("Create Web Site " & NameSiteWS, 20)
                counter = 4
                ' The new id is one more than the largest id still present; with ids 1, 2 and 5 it
                ' becomes 6, and if the site just removed held 5 it becomes 3.
                id = 0
                For Each website In mng.Sites
                    If website.Id > id Then
                        id = CInt(website.Id)
                    End If
                Next
                id += 1

                newSite = mng.Sites.CreateElement
                newSite.Name = NameSiteWS
                newSite.Id = id
                ' Starts the site with no bindings so the http binding built below is its only
                ' one.
                newSite.Bindings.Clear()
                Dim newBinding As Binding = newSite.Bindings.CreateElement
                newBinding.Protocol = "http"
                ' A blank address becomes "*" and is written back to the property; with port 80
                ' the binding is "*:80:", meaning all addresses and no host header.
                If IPAddress.Trim = "" Then IPAddress = "*"
                newBinding.BindingInformation = IPAddress & ":" & Port & ":"
                newSite.Bindings.Add(newBinding)

                clsInstall.SetMsg("Create Web Site " & NameSiteWS, 50)
                ' Pool handling mirrors CreateVirDir: reuse by name or create with v2.0, 32-bit,
                ' autostart and Classic settings, then optionally set the custom identity.
                If isApplicationPool Then ' Applicatio Pool
                    counter = 5
                    exist = False
                    For Each ap In mng.ApplicationPools
                        If ap.Name.ToLower = ApplicationPoolName.ToLower Then
                            exist = True
                            ApplicationP = ap
                            Exit For
                        End If
                    Next
                    If Not exist Then
                        clsInstall.SetMsg("Create Application Pool " & ApplicationPoolName, 50)
                        counter = 6
                        ApplicationP = mng.ApplicationPools.CreateElement
                        ApplicationP.Name = ApplicationPoolName
                        ApplicationP.ManagedRuntimeVersion = "v2.0"
                        ApplicationP.Enable32BitAppOnWin64 = True
                        ApplicationP.AutoStart = True
                        ApplicationP.ManagedPipelineMode = ManagedPipelineMode.Classic
                        mng.ApplicationPools.Add(ApplicationP)
                    End If
                    If Not isDefaultUser Then
                        counter = 7
                        ApplicationP.ProcessModel.IdentityType = ProcessModelIdentityType.SpecificUser
                        ApplicationP.ProcessModel.UserName = AnonymousUserName
                        ApplicationP.ProcessModel.Password = AnonymousUserPass
                    End If
                    counter = 8
                    app = newSite.Applications.CreateElement
                    app.ApplicationPoolName = ApplicationPoolName
                    ' The root application "/" carries the site's pool assignment.
                    app.Path = "/"
                    newSite.Applications.Add(app)
                Else
                    counter = 9
                    app = newSite.Applications.CreateElement
                    app.ApplicationPoolName = "DefaultAppPool"
                    app.Path = "/"
                    newSite.Applications.Add(app)
                End If
                exist = False
                ' A fresh application normally has no directories, so a root "/" directory is
                ' created below when none is found.
                For Each vd In app.VirtualDirectories
                    If vd.Path.ToLower = "/" Then
                        vdr = vd
                        counter = 10
                        exist = True
                        Exit For
                    End If
                Next

                counter = 11
                If Not exist Then
                    vdr = app.VirtualDirectories.CreateElement
                    vdr.Path = "/"
                    app.VirtualDirectories.Add(vdr)
                End If

                counter = 12
                ' WS_Path becomes the folder served at the root of the site.
                vdr.PhysicalPath = WS_Path
                If Not isDefaultUser Then
                    counter = 13
                    vdr.UserName = AnonymousUserName
                    vdr.Password = AnonymousUserPass
                End If

                counter = 14
                ' The site is added to the collection only after it is fully built, and the single
                ' commit writes the removal, the pool and the new site together.
                mng.Sites.Add(newSite)
                mng.CommitChanges()
                clsInstall.SetMsg("Create Application Pool " & ApplicationPoolName, 100)
            End If
            
        Catch ex As Exception
            clsInstall.ErrMsg += "Error Create Web Site " & vbCrLf
            ErrDesc = "IIS(CreateWebSite) " & counter.ToString & " " & ex.Message
            Return False
        Finally
            If Not mng Is Nothing Then
                mng.Dispose()
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Deletes site NameSiteWS and, when isApplicationPool is set, the pool named
    ''' ApplicationPoolName, in one commit; missing items are skipped and success is written to
    ''' cCom.clsLog.
    ''' </summary>
    Private Function RemoveWebSite(ByRef clsInstall As cInstall) As Boolean
        Dim counter As Integer = 0
        clsInstall.SetMsg("Remove Web Site " & NameSiteWS, 0)
        Dim mng As ServerManager
        Try
            counter = 1
            mng = New ServerManager
        Catch ex As Exception
            clsInstall.ErrMsg += "Error Remove Web Site " & vbCrLf
            ErrDesc = "IIS7(RemoveWebSite) " & counter.ToString & " " & ex.Message
            Return False
        End Try

        Try
            For Each site In mng.Sites
                If site.Name.ToLower = NameSiteWS.ToLower Then
                    counter = 2
                    mng.Sites.Remove(site)
                    Exit For
                End If
            Next

            clsInstall.SetMsg("Remove Web Site " & NameSiteWS, 50)
            ' The pool is removed by name without checking whether other sites use it.
            If isApplicationPool Then
                For Each ap In mng.ApplicationPools
                    If ap.Name.ToLower = ApplicationPoolName.ToLower Then
                        counter = 3
                        mng.ApplicationPools.Remove(ap)
                        Exit For
                    End If
                Next
            End If

            counter = 4
            ' The log entry below is written only after this commit succeeds.
            mng.CommitChanges()
            clsInstall.SetMsg("Remove Web Site " & NameSiteWS, 100)
            cCom.clsLog.Write("Web Site " & NameSiteWS & " has been removed")
        Catch ex As Exception
            clsInstall.ErrMsg += "Error Remove Web Site " & vbCrLf
            ErrDesc = "IIS7(RemoveWebSite) " & counter.ToString & " " & ex.Message
            Return False
        Finally
            If Not mng Is Nothing Then
                mng.Dispose()
            End If
        End Try

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Sets nothing; every setting comes from the properties before an operation is called.
    ''' </summary>
    Public Sub New()

    End Sub

End Class
