Imports OM
Imports System.Text
Imports System.Web.Script.Serialization
Imports LiveSupportEntity

'/* Class Method Summary
''WriteResult -  Write Serialized Data To HttpResponse
''AppendError - Append Response Error To _error StringBuilder
''JsonDeserialize - Deserialize Json To OMLogin Class 
''CheckOnline - Check Support Admin And Department User Is Online Or Not
''UsersList - Get List Of OMEnterprise Users And Write As Json
''GroupsList - Get List Of OMEnterprise Group And Write As Json
''Depatment - Get Department By DepartmentID And Write As Json
''DepatmentList - Get List Of Department And Write As Json
''SettingList- Get List Of Setting And Write As Json
''SaveSettings - Save Setting To Database
''SaveDepartment - Save Department To Database
''SaveDepartmentUser - Save DepartmentUser To Database
''SaveSetting - Save Single Setting To Database
''GetSetting - Get Setting By The Setting Name Or Return Blank If Setting Not Exist
''GetOnlineUsers - Get List Of Online Users
''DeleteDepartment - Delete Department By DepartmentID
'*/

Public Class AjaxRequest
    Inherits LiveSupportWebPage

    ''' <summary>
    ''' User key of the logged-in admin or manager, read from the session; it is stamped as creator
    ''' and last updater on every department, user and setting record saved here.
    ''' </summary>
    Dim _UserKey As String = String.Empty
    ''' <summary>
    ''' Access token from the session, passed to the LSPro calls that list users and groups and look
    ''' up a single user.
    ''' </summary>
    Dim _SessionKey As String = String.Empty
    ''' <summary>
    ''' Collects validation messages across SaveSetting, SaveDepartment and SaveDepartmentUser
    ''' within one request; whether it is still empty decides if SaveSettings goes on to the next
    ''' setting, and its text becomes the Error field of the reply.
    ''' </summary>
    Dim _error As New StringBuilder()

    ''' <summary>
    ''' Serializes the given object, usually an anonymous Error/Result pair, as JSON and ends the
    ''' response so no page markup follows it.
    ''' </summary>
    Private Sub WriteResult(ByVal result As Object)
        Response.Write(New JavaScriptSerializer().Serialize(result))
        Response.End()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '' Check the User Has A Session That Valid 

        Dim mode As String = Request("mode")

        ' checkonline is handled before the session check, so it answers even when no admin is
        ' logged in.
        Select Case mode
            Case "checkonline" '' Check Online Or Not
                CheckOnline()
                Return
        End Select

        _UserKey = CStr(Session("LiveSupportUserKey"))
        _SessionKey = CStr(Session("LiveSupportSessionKey"))

        If String.IsNullOrEmpty(_UserKey) Then
            ' Unlike WriteResult, this reply does not call Response.End.
            Response.Write(New JavaScriptSerializer().Serialize(New With {.[Error] = "SESSION EXPIRED"}))
            Return
        End If

        ' A missing or unknown mode matches no case and writes nothing here.
        Select Case mode
            Case "savesetting" '' Save Setting
                SaveSettings()
            Case "savedepartment" '' Save Department
                SaveDepartment()
            Case "depatmentlist" '' Get Department List
                DepatmentList()
            Case "depatment" '' Get Department By DepartmentID
                Depatment()
            Case "settinglist" '' Get Setting List
                SettingList()
            Case "userslist" '' Get Users List
                UsersList()
            Case "grouplist" '' Get Group List
                GroupsList()
            Case "deletedepartment"
                DeleteDepartment()
        End Select
    End Sub

    ''' <summary>
    ''' Gives back the stored value, or an empty string when no setting has that name, so callers
    ''' need no null check.
    ''' </summary>
    Private Function GetSetting(ByVal name As String) As String

        Dim setting As LiveSupportEntity.Setting = LiveSupportRepository.GetSetting(name)
        Dim value As String = String.Empty

        If setting IsNot Nothing Then
            value = setting.Value
        End If

        Return value
    End Function

    ''' <summary>
    ''' Writes plain text "true" when at least one user assigned to any department is among LSPro's
    ''' online users, otherwise "false"; any exception is logged and leaves the answer "false".
    ''' </summary>
    Private Sub CheckOnline()
        Dim retval As String = "false"

        Try
            '' We only Check That Is There Any Support User Is Online Not
            '' Because The Administrator Account Credential Setting Not Define
            Dim operatorKey As String = String.Empty
            Dim departmentList As List(Of LiveSupportEntity.Department) = LiveSupportRepository.GetDepartmentList()

            Dim AuthenticationUserName As String = GetSetting("AuthenticationUserName")
            Dim AuthenticationPassword As String = GetSetting("AuthenticationPassword")

            Dim sessionKey As String = String.Empty
            Dim useAdminSession As Boolean = True
            Dim asAdmin As Boolean = False

            ' The stored service account is used only if it logs in successfully and is an admin
            ' or manager; its token then queries online users, otherwise GetOnlineUsers is called
            ' with an empty key.
            Dim sysuser As OMLogin = LSPro.ValidateUser(AuthenticationUserName, AuthenticationPassword)
            If sysuser IsNot Nothing AndAlso sysuser.Status = LoginStatus.Success Then
                asAdmin = LSPro.IsAdminUser(sysuser.AccessToken)
                If Not asAdmin Then asAdmin = LSPro.IsManagerUser(sysuser.AccessToken)

                If asAdmin Then
                    sessionKey = sysuser.AccessToken
                    useAdminSession = False
                End If
            End If

            Dim onlineUsers As List(Of OMUser) = GetOnlineUsers(sessionKey)
            Dim onlineCount As Integer

            operatorKey = String.Empty

            For Each department As LiveSupportEntity.Department In departmentList
                For Each departmentUser As LiveSupportEntity.DepartmentUser In department.DepartmentUsers

                    operatorKey = departmentUser.UserKey
                    ' An online user whose key is Nothing is compared as an empty string, so the
                    ' lookup does not throw on it.
                    Dim user As OMUser = (From o As OMUser In onlineUsers
                         Where (IIf(o.UserKey Is Nothing, "", o.UserKey)) = operatorKey).FirstOrDefault

                    If user IsNot Nothing Then
                        onlineCount += 1
                    Else
                        If String.IsNullOrEmpty(sessionKey) Then
                            sessionKey = departmentUser.UserKey
                        End If
                    End If

                Next
            Next


            ' Example: two departments with three assigned users, one of them online, give
            ' onlineCount 1 and the reply "true"; a user assigned to both departments and online
            ' counts twice.
            If onlineCount > 0 Then
                retval = "true"
            End If


        Catch ex As Exception
            WriteLog(String.Format("*** Error on CheckOnline: {0}", ex.Message))
        End Try

        Response.Write(retval)
        Response.End()
    End Sub

    ''' <summary>
    ''' Keeps only each user's key; if LSPro throws, the error is logged and an empty list comes
    ''' back, which makes CheckOnline answer "false".
    ''' </summary>
    Private Function GetOnlineUsers(ByVal sessionKey As String) As List(Of OMUser)

        Dim lstUser As List(Of OMUser) = New List(Of OMUser)

        Try
            lstUser = (From u As User In LSPro.GetOnlineUsers(sessionKey) Select New OMUser With {.UserKey = u.UserKey}).ToList()
        Catch ex As Exception
            WriteLog(String.Format("*** Error on GetOnlineUsers: {0}", ex.Message))
        End Try
        Return lstUser
    End Function

    Private Sub DeleteDepartment()
        ' CInt throws if id is missing or not numeric, so no JSON reply is written in that case.
        LiveSupportRepository.DeleteDepartment(CInt(Request("id")))
        WriteResult(New With {.[Error] = String.Empty, .Result = String.Empty})
    End Sub

    Private Sub UsersList()
        ' Uses the caller's own access token from the session.
        WriteResult(New With {.[Error] = String.Empty, .Result = LSPro.GetAllUsers(_SessionKey)})
    End Sub

    Private Sub GroupsList()
        WriteResult(New With {.[Error] = String.Empty, .Result = LSPro.GetAllGroups(_SessionKey)})
    End Sub

    Private Sub Depatment()
        WriteResult(New With {.[Error] = String.Empty, .Result = LiveSupportRepository.GetDepartment(CInt(Request("id")))})
    End Sub

    Private Sub DepatmentList()
        WriteResult(New With {.[Error] = String.Empty, .Result = LiveSupportRepository.GetAllDepartments()})
    End Sub

    Private Sub SettingList()
        WriteResult(New With {.[Error] = String.Empty, .Result = LiveSupportRepository.GetAllSettings()})
    End Sub

    ''' <summary>
    ''' Saves three settings in this order and skips each later one once an earlier one has failed;
    ''' for example, an empty LiveUserGroupKey means neither authentication setting is written, and
    ''' the reply holds only that one message.
    ''' </summary>
    Private Sub SaveSettings()
        SaveSetting("LiveUserGroupKey", Request("LiveUserGroupKey"))

        If String.IsNullOrEmpty(_error.ToString()) Then
            SaveSetting("AuthenticationUserName", Request("AuthenticationUserName"))
        End If

        If String.IsNullOrEmpty(_error.ToString()) Then
            SaveSetting("AuthenticationPassword", Request("AuthenticationPassword"))
        End If

        WriteResult(New With {.[Error] = _error.ToString()})
    End Sub

    Private Sub SaveDepartment()
        Dim DepartmentName As String = Request("DepartmentName")
        ' The posted id is converted implicitly to Integer; if FindDepartment finds no department
        ' for it, a new one is created further down.
        Dim ID As Integer = Request("id")
        Dim hasError As Boolean
        Dim saved As Boolean
        ' The posted value is a comma-separated list of user entries; "a,,b" splits into three
        ' pieces, and the empty one is skipped both by the count and by the save loop.
        Dim users As String() = Split(Request("searchablems2side__dx"), ",")

        If String.IsNullOrEmpty(DepartmentName) Then
            AppendError("Department name is required")
            hasError = True
        End If

        If Not String.IsNullOrEmpty(DepartmentName) And Not hasError Then
            ' Names of 100 characters or more are rejected, so 99 is the longest allowed.
            If DepartmentName.Length >= 100 Then
                AppendError("Department name must be under 100 characters")
                hasError = True
            End If
        End If

        If Not hasError Then
            If LiveSupportRepository.IsDepartmentAlreayExist(ID, DepartmentName) Then
                AppendError("Department name already exist")
                hasError = True
            End If
        End If

        If Not hasError Then
            Dim userCount As Integer = 0
            For Each u As String In users
                If Not String.IsNullOrEmpty(u) Then
                    userCount += 1
                End If
            Next
            If userCount <= 0 Then
                AppendError("Select any one user")
                hasError = True
            End If
        End If

        ' Only after every check passes: load or create the department, set its name and audit
        ' fields, save it, then rebuild its user list.
        If Not hasError Then
            Dim department As LiveSupportEntity.Department = LiveSupportRepository.FindDepartment(ID)
            If department Is Nothing Then
                department = New LiveSupportEntity.Department
                department.CreatedUserKey = _UserKey
            End If
            department.DepartmentName = DepartmentName
            department.LastUpdatedUserKey = _UserKey
            department.LastUpdatedDate = Now()
            saved = LiveSupportRepository.SaveDepartment(department)

            ' Existing assignments are deleted before the posted users are added, so the posted
            ' list becomes the whole membership; a failure in SaveDepartmentUser adds to the error
            ' text even though the department itself is already saved.
            LiveSupportRepository.DeleteUsers(department.DepartmentID)
            For Each user As String In users
                If Not String.IsNullOrEmpty(user) Then
                    ' Each entry goes through ReplaceKey before it is checked and stored as a user
                    ' key.
                    SaveDepartmentUser(department.DepartmentID, ReplaceKey(user))
                End If
            Next

        End If

        WriteResult(New With {.[Error] = _error.ToString()})
    End Sub

    ''' <summary>
    ''' Checks that the key is present and at most 100 characters, that the department ID is
    ''' positive, and that LSPro knows the user, whose current display name is copied onto the
    ''' record; the first failure appends its message and the save is skipped.
    ''' </summary>
    Private Sub SaveDepartmentUser(ByVal departmentID As Integer, ByVal userkey As String)
        Dim hasError As Boolean

        If String.IsNullOrEmpty(userkey) Then
            AppendError("Username is required")
            hasError = True
        End If

        If Not String.IsNullOrEmpty(userkey) And Not hasError Then
            ' A key of exactly 100 characters passes here, while department names must stay under
            ' 100.
            If userkey.Length > 100 Then
                AppendError("Userkey must be under 100 characters")
                hasError = True
            End If
        End If

        If Not hasError Then
            If departmentID <= 0 Then
                AppendError("Department is required")
                hasError = True
            End If
        End If

        Dim displayName As String = String.Empty

        If Not hasError Then
            Dim user As User = LSPro.GetUser(_SessionKey, userkey)
            If user IsNot Nothing Then
                displayName = user.DisplayName
            Else
                AppendError("User does not exist")
                hasError = True
            End If
        End If

        Dim saved As Boolean

        If Not hasError Then
            Dim DepartmentUser As New LiveSupportEntity.DepartmentUser
            DepartmentUser.CreatedUserKey = _UserKey
            DepartmentUser.UserKey = userkey
            DepartmentUser.DisplayName = displayName
            DepartmentUser.DepartmentID = departmentID
            DepartmentUser.LastUpdatedUserKey = _UserKey
            DepartmentUser.LastUpdatedDate = Now()
            saved = LiveSupportRepository.SaveDepartmentUser(DepartmentUser)
        End If
    End Sub

    ''' <summary>
    ''' Inserts or updates a setting by name: an empty value is reported as "&lt;name&gt; is
    ''' required" and nothing is written, otherwise the existing record is updated or a new one is
    ''' created with the caller as creator.
    ''' </summary>
    Private Sub SaveSetting(ByVal name As String, ByVal value As String)
        Dim hasError As Boolean
        Dim saved As Boolean

        If String.IsNullOrEmpty(value) Then
            AppendError(name & " is required")
            hasError = True
        End If

        If Not hasError Then
            Dim setting As LiveSupportEntity.Setting = LiveSupportRepository.GetSetting(name)
            If setting Is Nothing Then
                setting = New LiveSupportEntity.Setting
                setting.CreatedUserKey = _UserKey
            End If
            setting.Name = name
            setting.Value = value
            setting.LastUpdatedUserKey = _UserKey
            setting.LastUpdatedDate = Now()
            saved = LiveSupportRepository.SaveSetting(setting)
        End If
    End Sub

    Private Function JsonDeserialize(ByVal content As String) As OMLogin
        Dim js As New JavaScriptSerializer
        Dim retVal As OMLogin = js.Deserialize(Of OMLogin)(content)
        Return retVal
    End Function

    Private Sub AppendError(ByVal err As String)
        ' Every message ends with a newline, so the Error field carries one message per line.
        _error.Append(err & Environment.NewLine)
    End Sub


End Class
