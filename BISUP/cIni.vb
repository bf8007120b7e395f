Imports System
Imports System.Xml

Public Class cIni
    ''' <summary>
    ''' Holds the document that WriteIni builds and saves. It is kept apart from xDocR, so writing
    ''' never changes the values that ReadValue returns.
    ''' </summary>
    Dim xDocW As New XmlDocument
    ''' <summary>
    ''' Holds the file loaded by LoadIni. ReadValue and so ReadIni query only this document, so
    ''' LoadIni must succeed first or every read falls back to its default.
    ''' </summary>
    Dim xDocR As New XmlDocument
    ''' <summary>
    ''' xRoot is created in WriteIni, and every Write section method appends its element to it, so
    ''' those methods only work when called from WriteIni. The other fields just hold the section
    ''' element currently being built.
    ''' </summary>
    Private xIIS, xSQL, xComPlus, xPlan, xETL, xRoot As XmlElement
    ''' <summary>
    ''' The ASCII bytes of this string are passed as both the key and the IV to the DES encryptor
    ''' and decryptor. DES needs 8 bytes, and changing the string makes passwords saved earlier
    ''' impossible to decrypt.
    ''' </summary>
    Dim desKey As Byte() = System.Text.Encoding.ASCII.GetBytes("CHANGEME")

    ''' <summary>
    ''' Returns True only when the file existed and was deleted. A missing file returns False just
    ''' like a failed delete, but only the failure is logged.
    ''' </summary>
    Public Function RemoveIniSupp() As Boolean
        Dim pathIniSupp As String = GetIniSuppPath()
        If System.IO.File.Exists(pathIniSupp) Then
            Try
                System.IO.File.Delete(pathIniSupp)
                Return True
            Catch ex As Exception
                clsLog.Write(ex.ToString)
                Return False
            End Try
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns False when the file is missing or cannot be parsed as XML. In that case xDocR stays
    ''' empty and every later ReadValue yields its default.
    ''' </summary>
    Public Function LoadIni() As Boolean
        Dim pathIniSupp As String = GetIniSuppPath()
        If System.IO.File.Exists(pathIniSupp) Then
            Try
                xDocR.Load(pathIniSupp)
                Return True
            Catch ex As Exception
                clsLog.Write(ex.ToString)
                Return False
            End Try
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Any old completion file is always removed first, and "ok" is written only when not
    ''' cancelled. The file's existence therefore signals a finished run, while a cancel leaves no
    ''' file.
    ''' </summary>
    Public Function WriteCompletion(ByVal isCancel As Boolean) As Boolean
        Dim pathCompletion = Application.StartupPath + "\" + cCom.gCompletionName
        Dim sw As System.IO.StreamWriter = Nothing
        Try
            If System.IO.File.Exists(pathCompletion) Then System.IO.File.Delete(pathCompletion)
            If Not isCancel Then
                sw = New System.IO.StreamWriter(pathCompletion, False)
                sw.WriteLine("ok")
            End If
            Return True
        Catch ex As Exception
            clsLog.Write(ex.ToString)
            Return False
        Finally
            ' Closes the writer on both the success and the exception path, so the file handle is
            ' released.
            If sw IsNot Nothing Then sw.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the XPath /ini/Title/Name, so ReadValue("Plan","Version") reads /ini/Plan/Version.
    ''' Title and Name are inserted unescaped and must be plain element names; a missing node
    ''' returns DefVal.
    ''' </summary>
    Public Function ReadValue(ByVal Title As String, ByVal Name As String, Optional ByVal DefVal As String = "") As String
        Dim nodeR As XmlNode = xDocR.SelectSingleNode("/ini/" & Title & "/" & Name)
        If nodeR IsNot Nothing Then
            Return nodeR.InnerText
        Else
            Return DefVal
        End If
    End Function
    ''' <summary>
    ''' Works like ReadValue, but the path is relative to the given node, so nodeR must not be
    ''' Nothing.
    ''' </summary>
    Public Function ReadValueNode(ByVal nodeR As Xml.XmlNode, ByVal Name As String, Optional ByVal DefVal As String = "") As String
        Dim node As XmlNode = nodeR.SelectSingleNode("./" & Name)
        If node IsNot Nothing Then
            Return node.InnerText
        Else
            Return DefVal
        End If
    End Function
    ''' <summary>
    ''' Places gIniName next to the install directory by cutting gInstallDir at its last backslash.
    ''' For example, "C:\Prog\BI" gives "C:\Prog\" &amp; gIniName, while "C:\Prog\BI\" only loses
    ''' the trailing slash, so the file lands inside BI. With no backslash past index 0, it returns
    ''' "".
    ''' </summary>
    Public Function GetIniSuppPath() As String
        Dim sDir As String = gInstallDir
        Dim pos As Integer = sDir.LastIndexOf("\")
        If pos > 0 Then
            sDir = sDir.Substring(0, pos)
            sDir += "\" & gIniName
            Return sDir
        End If
        Return ""
    End Function
    ''' <summary>
    ''' The sections are written in this order: Plan, BI, the SQL sections, ETL, then WEB. Each call
    ''' appends another root to xDocW, and an XmlDocument allows only one, so this runs once per
    ''' instance. No exceptions are caught here.
    ''' </summary>
    Public Sub WriteIni()
        Dim pathIniSupp As String = GetIniSuppPath()
        xRoot = xDocW.CreateElement("ini")
        xDocW.AppendChild(xRoot)
        WritePlan()
        WriteBI()
        ' Flags 0 to 3 select entries of cCom.lstSQL, flag 4 is ETL and flag 5 is the web section;
        ' ReadIni uses the same indexes.
        For i As Integer = 0 To 3
            If gaPresentPlan(i) Then WriteSql(i)
        Next
        If gaPresentPlan(4) Then WriteETL()
        If gaPresentPlan(5) Then WriteIIS()
        xDocW.Save(pathIniSupp)
    End Sub
    ''' <summary>
    ''' The flags are taken from the characters of PresentPlan, which must be at least six long or
    ''' Substring throws. For example, "101001" loads SQL 0, SQL 2 and WEB. Flags are only ever set
    ''' to True here, never cleared.
    ''' </summary>
    Public Sub ReadIni()
        ReadPlan()
        ReadBI()
        For i As Integer = 0 To 3
            If gPresentPlan.Substring(i, 1) = "1" Then
                gaPresentPlan(i) = True
                ReadSql(i)
            End If
        Next
        If gPresentPlan.Substring(4, 1) = "1" Then
            gaPresentPlan(4) = True
            ReadETL()
        End If
        If gPresentPlan.Substring(5, 1) = "1" Then
            gaPresentPlan(5) = True
            ReadIIS()
        End If
    End Sub
    Private Sub WritePlan()
        xPlan = xDocW.CreateElement("Plan")
        Dim node As XmlNode = xDocW.CreateElement("Version")
        ' The current version is saved here, but ReadPlan loads it into gTKSqlVerBefore, so after
        ' a read it means the previously installed version.
        node.InnerText = gTKSqlVer
        xPlan.AppendChild(node)

        node = xDocW.CreateElement("InstallPlan")
        node.InnerText = gInstallPlan
        xPlan.AppendChild(node)

        node = xDocW.CreateElement("PresentPlan")
        node.InnerText = gPresentPlan
        xPlan.AppendChild(node)

        node = xDocW.CreateElement("InstallDir")
        node.InnerText = gInstallDir
        xPlan.AppendChild(node)
        xRoot.AppendChild(xPlan)
    End Sub
    Private Sub ReadPlan()
        gInstallPlan = ReadValue("Plan", "InstallPlan")
        gPresentPlan = ReadValue("Plan", "PresentPlan")
        gTKSqlVerBefore = ReadValue("Plan", "Version")
    End Sub
    Private Sub WriteIIS()
        Dim sMark As String = "WEB"
        xIIS = xDocW.CreateElement(sMark)
        Dim myObj As iIIS = cCom.clsIIS
        Dim node As XmlNode = xDocW.CreateElement("AnonymousUserName")
        node.InnerText = myObj.AnonymousUserName
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("AnonymousUserPass")
        ' Only the password is encrypted; ReadIIS passes it back through Decrypt with the same
        ' desKey.
        node.InnerText = Encrypt(myObj.AnonymousUserPass)
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("ApplicationPoolName")
        node.InnerText = myObj.ApplicationPoolName
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("IPAddress")
        node.InnerText = myObj.IPAddress
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("isApplicationPool")
        ' Booleans and integers are stored as their string form, such as "True", and CBool or CInt
        ' in ReadIIS parse them back.
        node.InnerText = myObj.isApplicationPool
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("isDefaultUser")
        node.InnerText = myObj.isDefaultUser
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("ModeIIS")
        node.InnerText = myObj.ModeIIS
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("NameSiteWS")
        node.InnerText = myObj.NameSiteWS
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("NameSiteVD")
        node.InnerText = myObj.NameSiteVD
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("VD_Path")
        node.InnerText = myObj.VD_Path
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("WS_Path")
        node.InnerText = myObj.WS_Path
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("Port")
        node.InnerText = myObj.Port
        xIIS.AppendChild(node)
        node = xDocW.CreateElement("IsNewInstallation")
        node.InnerText = myObj.IsNewInstallation
        xIIS.AppendChild(node)
        xRoot.AppendChild(xIIS)
    End Sub
    Private Sub ReadIIS()
        Dim sMark As String = "WEB"
        Dim myObj As iIIS = cCom.clsIIS
        myObj.AnonymousUserName = ReadValue(sMark, "AnonymousUserName")
        myObj.AnonymousUserPass = Decrypt(ReadValue(sMark, "AnonymousUserPass"))
        myObj.ApplicationPoolName = ReadValue(sMark, "ApplicationPoolName")
        myObj.IPAddress = ReadValue(sMark, "IPAddress")
        ' When an element is missing, the defaults "True" and "0" apply; text that cannot be
        ' parsed makes CBool or CInt throw.
        myObj.isApplicationPool = CBool(ReadValue(sMark, "isApplicationPool", "True"))
        myObj.isDefaultUser = CBool(ReadValue(sMark, "isDefaultUser", "True"))
        myObj.ModeIIS = CInt(ReadValue(sMark, "ModeIIS", "0"))
        myObj.NameSiteWS = ReadValue(sMark, "NameSiteWS")
        myObj.NameSiteVD = ReadValue(sMark, "NameSiteVD")
        myObj.WS_Path = ReadValue(sMark, "WS_Path")
        myObj.VD_Path = ReadValue(sMark, "VD_Path")
        myObj.Port = ReadValue(sMark, "Port")
        myObj.IsNewInstallation = CBool(ReadValue(sMark, "IsNewInstallation", "True"))
    End Sub
    Private Sub WriteComPlus()
    End Sub
    Private Sub ReadComPlus()
    End Sub
    Private Sub WriteSql(ByVal i As Integer)
        Dim myObj As cDatabase = cCom.lstSQL(i)
        ' Each database's Mark becomes its element name, so every Mark must be a valid XML name
        ' and distinct from the others for ReadSql to find its own section.
        Dim sMark As String = myObj.Mark
        xSQL = xDocW.CreateElement(sMark)
        Dim node As XmlNode = xDocW.CreateElement("Authentication")
        node.InnerText = myObj.Authentication
        xSQL.AppendChild(node)
        node = xDocW.CreateElement("Database")
        node.InnerText = myObj.Database
        xSQL.AppendChild(node)
        node = xDocW.CreateElement("DataPath")
        node.InnerText = myObj.DataPath
        xSQL.AppendChild(node)
        node = xDocW.CreateElement("Password")
        node.InnerText = Encrypt(myObj.Password)
        xSQL.AppendChild(node)
        node = xDocW.CreateElement("ServerName")
        node.InnerText = myObj.ServerName
        xSQL.AppendChild(node)
        node = xDocW.CreateElement("UserName")
        node.InnerText = myObj.UserName
        xSQL.AppendChild(node)
        xRoot.AppendChild(xSQL)
    End Sub
    Private Sub WriteETL()
        Dim sMark As String = "ETL"
        Dim myObj As cETL = cCom.clsETL
        xETL = xDocW.CreateElement(sMark)
        Dim node As XmlNode = xDocW.CreateElement("Path")
        node.InnerText = myObj.Path
        xETL.AppendChild(node)
        xRoot.AppendChild(xETL)
    End Sub
    Private Sub WriteBI()
        Dim sMark As String = "BI"
        ' The xETL field is reused only as a holder for the element being built; WriteETL assigns
        ' it again later.
        xETL = xDocW.CreateElement(sMark)
        Dim node As XmlNode = xDocW.CreateElement("Path")
        node.InnerText = gInstall_TDir
        xETL.AppendChild(node)
        xRoot.AppendChild(xETL)
    End Sub
    Private Sub ReadSql(ByVal i As Integer)
        Dim myObj As cDatabase = cCom.lstSQL(i)
        Dim sMark As String = myObj.Mark
        myObj.Authentication = ReadValue(sMark, "Authentication")
        myObj.Database = ReadValue(sMark, "Database")
        myObj.DataPath = ReadValue(sMark, "DataPath")
        myObj.ServerName = ReadValue(sMark, "ServerName")
        myObj.UserName = ReadValue(sMark, "UserName")
        myObj.Password = Decrypt(ReadValue(sMark, "Password"))
    End Sub
    Private Sub ReadETL()
        Dim sMark As String = "ETL"
        Dim myObj As cETL = cCom.clsETL
        myObj.Path = ReadValue(sMark, "Path")
    End Sub
    Private Sub ReadBI()
        Dim sMark As String = "BI"
        gInstall_TDir = ReadValue(sMark, "Path")
    End Sub
    ''' <summary>
    ''' Null or empty input returns "". Otherwise the writer's default UTF-8 bytes are
    ''' DES-encrypted, and FlushFinalBlock adds the padding. GetBuffer can be longer than the data,
    ''' so only Length bytes go into the Base64 text.
    ''' </summary>
    Public Function Encrypt(ByVal originalString As String) As String
        If String.IsNullOrEmpty(originalString) Then
            Return ""
        End If
        Dim cryptoProvider As New System.Security.Cryptography.DESCryptoServiceProvider()
        Dim memoryStream As New System.IO.MemoryStream()
        Dim cryptoStream As New System.Security.Cryptography.CryptoStream(memoryStream, cryptoProvider.CreateEncryptor(desKey, desKey), System.Security.Cryptography.CryptoStreamMode.Write)
        Dim writer As New System.IO.StreamWriter(cryptoStream)
        writer.Write(originalString)
        writer.Flush()
        cryptoStream.FlushFinalBlock()
        writer.Flush()
        Return Convert.ToBase64String(memoryStream.GetBuffer(), 0, CInt(memoryStream.Length))
    End Function
    ''' <summary>
    ''' Reverses Encrypt: Base64 decode, DES decrypt, then read as text. Non-Base64 input or a
    ''' different key makes this throw, and the exception is not caught.
    ''' </summary>
    Public Function Decrypt(ByVal cryptedString As String) As String
        If String.IsNullOrEmpty(cryptedString) Then
            Return ""
        End If
        Dim cryptoProvider As New System.Security.Cryptography.DESCryptoServiceProvider()
        Dim memoryStream As New System.IO.MemoryStream(Convert.FromBase64String(cryptedString))
        Dim cryptoStream As New System.Security.Cryptography.CryptoStream(memoryStream, cryptoProvider.CreateDecryptor(desKey, desKey), System.Security.Cryptography.CryptoStreamMode.Read)
        Dim reader As New System.IO.StreamReader(cryptoStream)
        Return reader.ReadToEnd()
    End Function
End Class
