' Stand-in for the messaging server: its whole state is the XML file named by the appSetting
' "OM.DataFile", read on every call and written after each change. No file means no server.

Public Class LSPro
    Private Shared ReadOnly Gate As New Object()

    ' Runs work on the state under the lock and writes it back when it changed; Nothing when the file is not there.
    Private Shared Function Use(Of T)(work As Func(Of XElement, T)) As T
        SyncLock Gate
            Dim file = ConfigurationManager.AppSettings("OM.DataFile")
            If file.StartsWith("~") Then file = HostingEnvironment.MapPath(file)
            If Not IO.File.Exists(file) Then Return Nothing
            Dim doc = XDocument.Load(file)
            Dim changed = False
            AddHandler doc.Changed, Sub() changed = True
            Dim result = work(doc.Root)
            If changed Then doc.Save(file)
            Return result
        End SyncLock
    End Function

    Private Shared Function Connected(Of T)(work As Func(Of XElement, T)) As T
        Dim done = False
        Dim result = Use(Function(root)
                             done = True
                             Return work(root)
                         End Function)
        If Not done Then Throw New InvalidOperationException("The messaging server is not reachable")
        Return result
    End Function

    ' The users signed in with the token: none for an empty one
    Private Shared Function SignedIn(root As XElement, token As String) As IEnumerable(Of XElement)
        Return root.Elements("User").Where(Function(x) Not String.IsNullOrEmpty(token) AndAlso CStr(x.@Token) = token)
    End Function

    Private Shared Function UserOf(root As XElement, token As String) As XElement
        Dim u = SignedIn(root, token).FirstOrDefault()
        If u Is Nothing Then Throw New UnauthorizedAccessException("Invalid access token")
        Return u
    End Function

    Private Shared Function ManagerOf(root As XElement, token As String) As XElement
        Dim u = UserOf(root, token)
        If u.@Role <> "Admin" AndAlso u.@Role <> "Manager" Then Throw New UnauthorizedAccessException("Needs an admin or manager")
        Return u
    End Function

    Private Shared Function ToUser(x As XElement) As User
        Return New User With {.UserKey = x.@UserKey, .UserName = x.@UserName, .Email = x.@Email, .DisplayName = x.@DisplayName,
            .Gender = Gender.None, .GroupName = x.@GroupName, .Phone = x.@Phone, .CreatedDate = CDate(x.Attribute("CreatedDate"))}
    End Function

    Private Shared Function ToGroup(x As XElement) As Group
        Return New Group With {.GroupKey = x.@GroupKey, .GroupName = x.@GroupName}
    End Function

    Private Shared Function SignIn(userName As String, password As String, online As Boolean) As OMLogin
        Return Use(Function(root)
                       Dim u = root.Elements("User").FirstOrDefault(Function(x) String.Equals(x.@UserName, userName, StringComparison.OrdinalIgnoreCase) AndAlso x.@Password = password)
                       If u Is Nothing Then Return New OMLogin With {.Status = LoginStatus.InvalidUser}
                       If String.IsNullOrEmpty(u.@Token) Then u.@Token = Guid.NewGuid().ToString("N")
                       If online Then u.@Online = "true"
                       Return New OMLogin With {.Status = LoginStatus.Success, .AccessToken = u.@Token, .UserKey = u.@UserKey, .DisplayName = u.@DisplayName}
                   End Function)
    End Function

    Public Shared Function ValidateUser(userName As String, password As String) As OMLogin
        Return SignIn(userName, password, False)
    End Function

    Public Shared Function Login(userName As String, password As String) As OMLogin
        Return SignIn(userName, password, True)
    End Function

    Public Shared Sub Logout(token As String)
        Connected(Function(root)
                      For Each u In SignedIn(root, token)
                          u.@Token = Nothing
                          u.@Online = "false"
                      Next
                      Return True
                  End Function)
    End Sub

    ' The key of the user signed in with the token; Nothing when no one is
    Public Shared Function GetUserKey(token As String) As String
        Return Connected(Function(root) SignedIn(root, token).Select(Function(x) x.@UserKey).FirstOrDefault())
    End Function

    Public Shared Function IsAdminUser(token As String) As Boolean
        Return Connected(Function(root) UserOf(root, token).@Role = "Admin")
    End Function

    Public Shared Function IsManagerUser(token As String) As Boolean
        Return Connected(Function(root) UserOf(root, token).@Role = "Manager")
    End Function

    ' Reads the state with a valid token only
    Private Shared Function Read(Of T)(token As String, work As Func(Of XElement, T)) As T
        Return Connected(Function(root)
                             UserOf(root, token)
                             Return work(root)
                         End Function)
    End Function

    Public Shared Function GetOnlineUsers(token As String) As User()
        Return Read(token, Function(root) root.Elements("User").Where(Function(x) x.@Online = "true").Select(AddressOf ToUser).ToArray())
    End Function

    Public Shared Function GetAllUsers(token As String) As User()
        Return Read(token, Function(root) root.Elements("User").Select(AddressOf ToUser).ToArray())
    End Function

    Public Shared Function GetUser(token As String, userKey As String) As User
        Return GetAllUsers(token).FirstOrDefault(Function(u) u.UserKey = userKey)
    End Function

    Public Shared Function GetAllGroups(token As String) As Group()
        Return Read(token, Function(root) root.Elements("Group").Select(AddressOf ToGroup).ToArray())
    End Function

    Public Shared Function GetGroup(token As String, groupKey As String) As Group
        Return GetAllGroups(token).FirstOrDefault(Function(g) g.GroupKey = groupKey)
    End Function

    Public Shared Function GetCompanyName(token As String) As String
        Return Read(token, Function(root) root.@CompanyName)
    End Function

    Public Shared Sub CreateUser(token As String, userName As String, password As String, email As String, isAdmin As Boolean,
                                 groupName As String, displayName As String, gender As Gender, phone As String)
        Connected(Function(root)
                      ManagerOf(root, token)
                      If root.Elements("User").Any(Function(x) String.Equals(x.@UserName, userName, StringComparison.OrdinalIgnoreCase)) Then
                          Throw New InvalidOperationException(String.Format("The user name {0} is already taken", userName))
                      End If
                      root.Add(New XElement("User", New XAttribute("UserKey", Guid.NewGuid().ToString("N")), New XAttribute("UserName", userName),
                          New XAttribute("Password", password), New XAttribute("Role", If(isAdmin, "Admin", "User")), New XAttribute("Email", If(email, "")),
                          New XAttribute("DisplayName", If(displayName, "")), New XAttribute("GroupName", If(groupName, "")), New XAttribute("Phone", If(phone, "")),
                          New XAttribute("CreatedDate", Now), New XAttribute("Online", "false")))
                      Return True
                  End Function)
    End Sub

    Public Shared Sub UpdateUser(token As String, userKey As String, user As User)
        Connected(Function(root)
                      ManagerOf(root, token)
                      Dim u = root.Elements("User").First(Function(x) x.@UserKey = userKey)
                      u.@UserName = user.UserName
                      If Not String.IsNullOrEmpty(user.Password) Then u.@Password = user.Password
                      u.@Email = user.Email
                      u.@DisplayName = user.DisplayName
                      u.@GroupName = user.GroupName
                      u.@Phone = user.Phone
                      Return True
                  End Function)
    End Sub

    ' Deletes the user, and with it the user's session
    Public Shared Sub DeleteUser(token As String, userKey As String)
        Connected(Function(root)
                      ManagerOf(root, token)
                      root.Elements("User").Where(Function(x) x.@UserKey = userKey).Remove()
                      Return True
                  End Function)
    End Sub

    Public Shared Sub SendMessage(token As String, mode As Commands.LS_MODE, toUser As String, message As String,
                                  Optional groupChatKey As String = "", Optional options As String = "")
        Connected(Function(root)
                      root.Add(New XElement("Message", New XAttribute("From", UserOf(root, token).@UserKey), New XAttribute("To", If(toUser, "")),
                          New XAttribute("Mode", mode.ToString()), New XAttribute("Time", Now), If(message, "")))
                      Return True
                  End Function)
    End Sub

    Public Shared Sub SendMessage(token As String, mode As Commands.LS_MODE, text As String)
        SendMessage(token, mode, Nothing, text)
    End Sub
End Class
