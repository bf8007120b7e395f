' Installs and removes IIS web sites and virtual directories for a setup routine, using the
' settings held in the properties below. Create and Remove read ModeIIS to choose site only,
' virtual directory only, or both, and they call the private helpers in an order where a site
' exists before its directory is added and a directory goes before its site. Each helper opens its
' own IIsService, reports progress and failure lines to the passed cInstall, adds a detail line to
' ErrDesc and disposes the service in a Finally block. The other public functions are read-only
' lookups of sites and virtual directories.
Imports System.ServiceProcess
Imports System.IO
Imports Microsoft.AnalysisServices
Imports Microsoft.SqlServer
Imports IISManager

Public Class cIIS
    Implements iIIS

#Region "Properties"
    ''' <summary>
    ''' Set by the caller. CreateWebSite and CreateVirDir read it together with cCom.gIsNewInstall
    ''' to choose between updating existing paths and a full rebuild.
    ''' </summary>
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
    ''' Selects the work done by Create and Remove: 0 is virtual directory only, 1 is web site only,
    ''' 2 is both. Any other value matches no Case.
    ''' </summary>
    Private _ModeIIS As Integer
    Public Property ModeIIS() As Integer Implements iIIS.ModeIIS
        Get
            Return _ModeIIS
        End Get
        Set(ByVal value As Integer)
            _ModeIIS = value
        End Set
    End Property
    ''' <summary>
    ''' Holds an error log that grows with each failure. The setter appends instead of replacing, so
    ''' the text must be cleared by assigning an empty string.
    ''' </summary>
    Private _ErrDesc As String = ""
    Public Property ErrDesc() As String Implements iIIS.ErrDesc
        Get
            Return _ErrDesc
        End Get
        Set(ByVal value As String)
            'If value is empty then clear error message
            If value = "" Then
                _ErrDesc = ""
            Else
                ' Each non-empty assignment adds a new line. For example, assigning "a" and then
                ' "b" leaves "a" & vbCrLf & "b" & vbCrLf.
                _ErrDesc += value & vbCrLf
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
    ''' <summary>
    ''' Physical folder for the virtual directory. CreateVirDir passes it to AddVirtualDirectory, or
    ''' assigns it to an existing directory in update mode.
    ''' </summary>
    Private _VD_Path As String
    Public Property VD_Path() As String Implements iIIS.VD_Path
        Get
            Return _VD_Path
        End Get
        Set(ByVal value As String)
            _VD_Path = value
        End Set
    End Property
    ''' <summary>
    ''' Physical folder for the web site. CreateWebSite uses it for AddSite, or assigns it to an
    ''' existing site in update mode.
    ''' </summary>
    Private _WS_Path As String
    Public Property WS_Path() As String Implements iIIS.WS_Path
        Get
            Return _WS_Path
        End Get
        Set(ByVal value As String)
            _WS_Path = value
        End Set
    End Property
    ''' <summary>
    ''' Site description used to find the target site in the IIS site list. The create paths and the
    ''' lookups compare it case-insensitively, but RemoveWebSite and RemoveVirDir compare it
    ''' exactly.
    ''' </summary>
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
    ''' Kept as text. CreateWebSite converts it with Integer.Parse, so a non-numeric value throws
    ''' there and is reported as step 4.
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
    ''' When True, the IIsService is built with pool support, and the create and remove helpers also
    ''' create or remove the pool named by ApplicationPoolName.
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
    ''' When False, the create helpers copy AnonymousUserName and AnonymousUserPass onto the new
    ''' site or directory.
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
#End Region

#Region "Create"
    ''' <summary>
    ''' A ModeIIS value outside 0 to 2 falls through the Select, so the function returns the default
    ''' Boolean, False.
    ''' </summary>
    Public Function Create(ByRef clsInstall As cInstall) As Boolean Implements iIIS.Create
        Select Case ModeIIS
            Case 1 'Create WebStite
                Return CreateWebSite(clsInstall)
            Case 0 'Create VirDir
                Return CreateVirDir(clsInstall)
            Case 2 'Create WebSite  & VirDir
                ' The site is created first because CreateVirDir fails in full mode when no site
                ' named NameSiteWS exists. The directory step runs only if the site step succeeds.
                If CreateWebSite(clsInstall) Then
                    Return CreateVirDir(clsInstall)
                Else
                    Return False
                End If
        End Select
    End Function
#End Region
#Region "Remove"
    Public Function Remove(ByRef clsInstall As cInstall) As Boolean Implements iIIS.Remove
        Select Case ModeIIS
            Case 1 'Remove WebStite
                Return RemoveWebSite(clsInstall)
            Case 0 'Remove VirDir
                Return RemoveVirDir(clsInstall)
            Case 2 'Remove WebSite & VirDir
                ' Removal runs in the reverse order of Create. The directory is deleted before its
                ' site, and the site is removed only when the directory step returns True.
                If RemoveVirDir(clsInstall) Then
                    Return RemoveWebSite(clsInstall)
                Else
                    Return False
                End If
        End Select
    End Function
#End Region

#Region "Info"
#Region "ExistsNameSiteVD"
    ''' <summary>
    ''' Returns True when any site's description exactly matches NameSiteVD. The comparison is
    ''' case-sensitive, unlike the create helpers. On any exception it stores the message in ErrDesc
    ''' and returns False.
    ''' </summary>
    Public Function ExistsNameSiteVD() As Boolean
        Dim clsIIS As IIsService
        Try
            clsIIS = New IIsService(isApplicationPool)
        Catch ex As Exception
            ErrDesc = ex.Message
            Return False
        End Try
        Try
            Dim founded As Boolean = False
            Dim sitem As IIsSite
            For Each sitem In clsIIS.Sites
                If sitem.Description = NameSiteVD Then
                    founded = True
                    Exit For
                End If
            Next
            Return founded
        Catch ex As Exception
            ErrDesc = ex.Message
            Return False
        Finally
            If Not clsIIS Is Nothing Then
                clsIIS.Dispose()
            End If
        End Try
    End Function
#End Region
#Region "Create & Remove VirDir"
    ''' <summary>
    ''' Either repoints an existing virtual directory (update mode) or rebuilds it from scratch
    ''' under the site NameSiteWS. The local order records the last step reached, so a failure
    ''' message such as "IIS(CreateVirDir) 4 ..." shows which call threw. Progress goes to
    ''' clsInstall.SetMsg at 0, 50, 60, 70 and 100 percent.
    ''' </summary>
    Private Function CreateVirDir(ByRef clsInstall As cInstall) As Boolean
        Dim order As Integer = 0
        Dim msg As String = "Create Virtual Directory " & NameSiteVD
        clsInstall.SetMsg(msg, 0)
        Dim clsIIS As IIsService
        Try
            order = 1
            clsIIS = New IIsService(isApplicationPool)
        Catch ex As Exception
            ErrDesc = "IIS(CreateVirDir) " & order.ToString & " " & ex.Message
            clsInstall.ErrMsg += "Error Create Virtual Directory " & vbCrLf
            Return False
        End Try
        Try
            ' Update mode applies when the global flag is set and this object is not marked as a
            ' new installation. In that mode only the physical path of a matching directory
            ' changes. If the site or directory is not found, nothing changes and the method still
            ' returns True.
            If cCom.gIsNewInstall AndAlso Not IsNewInstallation Then 'IsNewInstallation
                For Each sitem As IIsSite In clsIIS.Sites
                    If sitem.Description.ToLower = NameSiteWS.ToLower Then
                        For Each vd As IIsVirtualDirectory In sitem.VirtualDirectories
                            If vd.Name.ToLower = NameSiteVD.ToLower Then
                                order = 2
                                vd.Path = VD_Path
                                Exit For
                            End If
                        Next
                        ' Only the first site with a matching description is searched.
                        Exit For
                    End If
                Next
            Else
                ' Full mode first confirms that the parent site exists, so that a missing site
                ' produces a clear message instead of silently doing nothing in the loop below.
                Dim isWebSite As Boolean = False
                For Each sitem As IIsSite In clsIIS.Sites
                    If sitem.Description.ToLower = NameSiteWS.ToLower Then
                        isWebSite = True
                        Exit For
                    End If
                Next
                If Not isWebSite Then
                    ErrDesc = "Web Site " & NameSiteWS & " does not exist"
                    clsInstall.ErrMsg += "Web Site " & NameSiteWS & " does not exist" & vbCrLf
                    Return False
                End If
                msg = "Create Virtual Directory " & NameSiteVD
                clsInstall.SetMsg(msg, 50)
                For Each sitem As IIsSite In clsIIS.Sites
                    If sitem.Description.ToLower = NameSiteWS.ToLower Then
                        order = 3
                        ' Any existing directory with this name is deleted before it is added
                        ' again, so repeated installs start from a fresh directory instead of
                        ' colliding with an old one.
                        sitem.DeleteVirtualDirectory(NameSiteVD)
                        order = 4
                        Dim vd As IIsVirtualDirectory = sitem.AddVirtualDirectory(NameSiteVD, VD_Path)
                        'Application Pool
                        If isApplicationPool Then
                            Dim appp As IIsApplicationPool
                            'Create Application Pool
                            order = 5
                            ' isAppPoolExists fills appp through its second argument when the pool
                            ' is found. Otherwise a new pool is added, so appp refers to a pool in
                            ' both branches before CreateApplication uses its Id.
                            If clsIIS.isAppPoolExists(ApplicationPoolName, appp) Then
                            Else
                                order = 6
                                msg = "Create Application Pool " & ApplicationPoolName
                                clsInstall.SetMsg(msg, 60)
                                appp = clsIIS.AddAppPool(ApplicationPoolName)
                            End If
                            If Not isDefaultUser Then
                                order = 7
                            End If
                            order = 8
                            msg = "Create Application "
                            clsInstall.SetMsg(msg, 60)
                            ' Makes the directory an application that runs in the chosen pool. The
                            ' else branch passes an empty pool id when pools are not in use.
                            vd.CreateApplication(NameSiteVD, appp.Id)
                        Else
                            order = 9
                            msg = "Create Application "
                            clsInstall.SetMsg(msg, 60)
                            vd.CreateApplication(NameSiteVD, "")
                        End If

                        msg = "Access Permission "
                        clsInstall.SetMsg(msg, 70)
                        order = 10
                        ' Enables both anonymous and Windows (NT) authentication on the directory.
                        vd.AuthenticationMethods = AuthenticationFlags.MD_AUTH_ANONYMOUS Or AuthenticationFlags.MD_AUTH_NT
                        If Not isDefaultUser Then
                            order = 11
                            vd.AnonymousUserName = AnonymousUserName
                            vd.AnonymousUserPass = AnonymousUserPass
                        End If

                        order = 12
                        ' Sets the directory's ASPNETVersion to ASPNETVersions.MD_ASP_20.
                        vd.ASPNETVersion = ASPNETVersions.MD_ASP_20
                        order = 13
                        ' Allows script execution in addition to read access.
                        vd.AccessPermissions = AccessPermissionFlags.MD_ACCESS_SCRIPT Or AccessPermissionFlags.MD_ACCESS_READ
                        msg = "Virtual Directory " & NameSiteVD & " was created"
                        clsInstall.SetMsg(msg, 100)
                    End If
                Next
            End If
        Catch ex As Exception
            ErrDesc = "IIS(CreateVirDir) " & order.ToString & " " & ex.Message
            clsInstall.ErrMsg += "Error Create Virtual Directory " & vbCrLf
            Return False
        Finally
            If Not clsIIS Is Nothing Then
                clsIIS.Dispose()
            End If
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Deletes the directory NameSiteVD under every site whose description exactly equals
    ''' NameSiteWS. When pools are in use, it also removes the pool named by ApplicationPoolName if
    ''' that pool exists. Returning True does not show that a directory was found, because no match
    ''' simply skips the body.
    ''' </summary>
    Private Function RemoveVirDir(ByRef clsInstall As cInstall) As Boolean
        Dim order As Integer = 0
        Dim msg As String = "Remove Virtual Directory " & NameSiteVD
        clsInstall.SetMsg(msg, 0)
        Dim clsIIS As IIsService
        Try
            order = 1
            clsIIS = New IIsService(isApplicationPool)
        Catch ex As Exception
            ErrDesc = "IIS(RemoveVirDir) " & order.ToString & " " & ex.Message
            clsInstall.ErrMsg += "Error Remove Virtual Directory " & vbCrLf
            Return False
        End Try
        Try

            msg = "Remove Virtual Directory " & NameSiteVD
            clsInstall.SetMsg(msg, 50)
            For Each sitem As IIsSite In clsIIS.Sites
                If sitem.Description = NameSiteWS Then
                    order = 2
                    sitem.DeleteVirtualDirectory(NameSiteVD)
                    If isApplicationPool Then
                        Dim appp As IIsApplicationPool
                        ' appp is filled by the out-style argument but is used here only as a
                        ' flag. The pool is then removed by name.
                        If clsIIS.isAppPoolExists(ApplicationPoolName, appp) Then
                            order = 3
                            clsIIS.RemoveAppPool(ApplicationPoolName)
                        End If
                    End If
                    msg = "Remove Virtual Directory " & NameSiteVD
                    clsInstall.SetMsg(msg, 100)
                End If
            Next
        Catch ex As Exception
            ErrDesc = "IIS(RemoveVirDir) " & order.ToString & " " & ex.Message
            clsInstall.ErrMsg += "Error Remove Virtual Directory " & vbCrLf
            Return False
        Finally
            If Not clsIIS Is Nothing Then
                clsIIS.Dispose()
            End If
        End Try
        Return True
    End Function

#End Region
#Region "Info IIS"
    ''' <summary>
    ''' Any error is kept only in sErr and never reported. An empty list can mean no sites or a
    ''' failed connection.
    ''' </summary>
    Public Function WebSites() As System.Collections.Generic.List(Of String) Implements iIIS.WebSites
        Dim clsIIS As IIsService
        Dim ret As New List(Of String)
        Dim sErr As String
        Try
            ' These lookups open the service with False, so no application pool support is
            ' requested for a read-only query.
            clsIIS = New IIsService(False)
        Catch ex As Exception
            sErr = ex.Message
        End Try
        Try
            ' If the constructor above failed, clsIIS is Nothing, and this loop throws. The second
            ' Catch absorbs that exception, so the function returns the empty list instead of
            ' raising.
            For Each websitem As IIsSite In clsIIS.Sites
                ' The site named "Default Web Site" is moved to the front of the list. Other sites
                ' keep their enumeration order after it.
                If websitem.Description = "Default Web Site" Then
                    ret.Insert(0, websitem.Description)
                Else
                    ret.Add(websitem.Description)
                End If
            Next
        Catch ex As Exception
            sErr = ex.Message
        Finally
            If Not clsIIS Is Nothing Then
                clsIIS.Dispose()
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Returns True when a site description matches siteDesc, ignoring case. Any failure, including
    ''' a failed connection, ends in False, because the messages are only kept in sErr.
    ''' </summary>
    Public Function IsWebSiteExists(ByVal siteDesc As String) As Boolean
        Dim clsIIS As IIsService
        Dim ret As Boolean = False
        Dim sErr As String
        Try
            clsIIS = New IIsService(False)
        Catch ex As Exception
            sErr = ex.Message
        End Try
        Try
            For Each websitem As IIsSite In clsIIS.Sites
                If websitem.Description.ToLower = siteDesc.ToLower Then
                    ret = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            sErr = ex.Message
        Finally
            If Not clsIIS Is Nothing Then
                clsIIS.Dispose()
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Collects the names of the virtual directories of every site whose description matches
    ''' siteDesc, ignoring case. It returns an empty list when there is no match or an error occurs.
    ''' </summary>
    Public Function VirDirs(ByVal siteDesc As String) As System.Collections.Generic.List(Of String) Implements iIIS.VirDirs
        Dim clsIIS As IIsService
        Dim ret As New List(Of String)
        Dim sErr As String
        Try
            clsIIS = New IIsService(False)
        Catch ex As Exception
            sErr = ex.Message
        End Try
        Dim vdItem As IIsVirtualDirectory
        Try
            For Each websitem As IIsSite In clsIIS.Sites
                If siteDesc.ToLower = websitem.Description.ToLower Then
                    For Each vdItem In websitem.VirtualDirectories
                        ret.Add(vdItem.Name)
                    Next
                End If
            Next
        Catch ex As Exception
            sErr = ex.Message
        Finally
            If Not clsIIS Is Nothing Then
                clsIIS.Dispose()
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Case-insensitive check for a named virtual directory under the first matching site. The
    ''' outer Exit For stops the search after that site, whether or not the directory was found.
    ''' </summary>
    Public Function IsVirDirExists(ByVal siteDesc As String, ByVal virDirName As String) As Boolean
        Dim clsIIS As IIsService
        Dim ret As Boolean = False
        Dim sErr As String
        Try
            clsIIS = New IIsService(False)
        Catch ex As Exception
            sErr = ex.Message
        End Try
        Dim vdItem As IIsVirtualDirectory
        Try
            For Each websitem As IIsSite In clsIIS.Sites
                If siteDesc.ToLower = websitem.Description.ToLower Then
                    For Each vdItem In websitem.VirtualDirectories
                        If vdItem.Name.ToLower = virDirName.ToLower Then
                            ret = True
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
        Catch ex As Exception
            sErr = ex.Message
        End Try
        Return ret
    End Function

#End Region
#End Region

#Region "Create & Remove WebSite"
    ''' <summary>
    ''' In update mode it only repoints the existing site to WS_Path. Otherwise it removes any site
    ''' with the same description, adds a new one, then sets its pool, permissions, authentication
    ''' and ASP.NET version and starts it. As in CreateVirDir, the local order names the failing
    ''' step in ErrDesc.
    ''' </summary>
    Private Function CreateWebSite(ByRef clsInstall As cInstall) As Boolean
        Dim order As Integer = 0
        Dim msg As String = "Create Web Site " & NameSiteWS
        clsInstall.SetMsg(msg, 0)
        Dim clsIIS As IIsService
        Try
            order = 1
            clsIIS = New IIsService(isApplicationPool)
        Catch ex As Exception
            clsInstall.ErrMsg += "Error Create Web Site " & vbCrLf
            ErrDesc = "IIS(CreateWebSite) " & order.ToString & " " & ex.Message
            Return False
        End Try
        Try
            'Create Web Site
            If cCom.gIsNewInstall AndAlso Not IsNewInstallation Then 'IsNewInstallation
                For Each sitem As IIsSite In clsIIS.Sites
                    If sitem.Description.ToLower = NameSiteWS.ToLower Then
                        order = 2
                        sitem.Path = WS_Path
                        Exit For
                    End If
                Next
            Else
                Dim sitem As IIsSite
                For Each sitem In clsIIS.Sites
                    If sitem.Description.ToLower = NameSiteWS.ToLower Then
                        order = 3
                        ' The old site is removed by Id before AddSite, so the new site does not
                        ' clash with an existing description or binding.
                        clsIIS.RemoveSite(sitem.Id)
                        Exit For
                    End If
                Next
                msg = "Create Web Site " & NameSiteWS
                clsInstall.SetMsg(msg, 20)
                order = 4
                ' The empty third argument and the parsed Port are passed to AddSite. For example,
                ' Port "8080" becomes the integer 8080, while "" or "abc" throws and the Catch
                ' reports step 4.
                sitem = clsIIS.AddSite(NameSiteWS, WS_Path, "", Integer.Parse(Port), IPAddress)
                msg = "Create Web Site " & NameSiteWS
                clsInstall.SetMsg(msg, 50)
                'Create Application Pool
                If isApplicationPool Then
                    Dim appp As IIsApplicationPool
                    'Create Application Pool
                    order = 5
                    ' As in CreateVirDir, appp refers to the pool from either the lookup or
                    ' AddAppPool before its Id is assigned to the site.
                    If clsIIS.isAppPoolExists(ApplicationPoolName, appp) Then
                    Else
                        msg = "Create Application Pool " & ApplicationPoolName
                        clsInstall.SetMsg(msg, 50)
                        order = 6
                        appp = clsIIS.AddAppPool(ApplicationPoolName)
                    End If
                    If Not isDefaultUser Then
                        order = 7
                    End If

                    order = 8
                    ' Sets the site's ApplicationName to the pool name, and its ApplicationPoolId
                    ' to the pool's Id.
                    sitem.ApplicationName = ApplicationPoolName
                    sitem.ApplicationPoolId = appp.Id
                End If
                ' This read-only setting is replaced at step 12 by script plus read, so the final
                ' permissions come from that later assignment.
                sitem.AccessPermissions = AccessPermissionFlags.MD_ACCESS_READ
                'Access Permission
                order = 9
                sitem.AuthenticationMethods = AuthenticationFlags.MD_AUTH_ANONYMOUS Or AuthenticationFlags.MD_AUTH_NT

                If Not isDefaultUser Then
                    order = 10
                    sitem.AnonymousUserName = AnonymousUserName
                    sitem.AnonymousUserPass = AnonymousUserPass
                End If

                order = 11
                sitem.ASPNETVersion = ASPNETVersions.MD_ASP_20
                order = 12
                sitem.AccessPermissions = AccessPermissionFlags.MD_ACCESS_SCRIPT Or AccessPermissionFlags.MD_ACCESS_READ

                order = 13
                ' Starts the site once its settings are in place. The last SetMsg reuses the
                ' "Create Web Site" text at 100 percent.
                sitem.StartSite(True)
                clsInstall.SetMsg(msg, 100)
            End If
        Catch ex As Exception
            clsInstall.ErrMsg += "Error Create Web Site " & vbCrLf
            ErrDesc = "IIS(CreateWebSite) " & order.ToString & " " & ex.Message
            Return False
        Finally
            If Not clsIIS Is Nothing Then
                clsIIS.Dispose()
            End If
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Removes only the first site whose description exactly equals NameSiteWS. It then removes the
    ''' named pool if pools are in use and it exists, and it writes each removal to cCom.clsLog. It
    ''' returns True even when no site matched.
    ''' </summary>
    Private Function RemoveWebSite(ByRef clsInstall As cInstall) As Boolean
        Dim order As Integer = 0
        Dim msg As String = "Remove Web Site " & NameSiteWS
        clsInstall.SetMsg(msg, 0)
        Dim clsIIS As IIsService
        Try
            order = 1
            clsIIS = New IIsService(isApplicationPool)
        Catch ex As Exception
            clsInstall.ErrMsg += "Error Remove Web Site " & vbCrLf
            ErrDesc = "IIS(RemoveWebSite) " & order.ToString & " " & ex.Message
            Return False
        End Try

        Try
            For Each sitem As IIsSite In clsIIS.Sites
                If sitem.Description = NameSiteWS Then
                    order = 2
                    clsIIS.RemoveSite(sitem.Id)
                    Exit For
                End If
            Next
            msg = "Remove Web Site " & NameSiteWS
            clsInstall.SetMsg(msg, 50)
            If isApplicationPool Then
                Dim appp As IIsApplicationPool
                ' The pool is removed even when no site was found above, because this check does
                ' not depend on the loop.
                If clsIIS.isAppPoolExists(ApplicationPoolName, appp) Then
                    order = 3
                    clsIIS.RemoveAppPool(ApplicationPoolName)
                    cCom.clsLog.Write("Remove " & ApplicationPoolName)
                End If
            End If
            clsInstall.SetMsg(msg, 100)
            cCom.clsLog.Write("Web Site " & NameSiteWS & " has been removed")
        Catch ex As Exception
            clsInstall.ErrMsg += "Error Remove Web Site " & vbCrLf
            ErrDesc = "IIS(RemoveWebSite) " & order.ToString & " " & ex.Message
            Return False
        Finally
            If Not clsIIS Is Nothing Then
                clsIIS.Dispose()
            End If
        End Try
        Return True
    End Function

#End Region

End Class
