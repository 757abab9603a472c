Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Security.Cryptography

Imports OM
Imports System.Text

Partial Public Class _Default
    Inherits LiveSupportWebPage

    ''' <summary>
    ''' Runs on every request. It clears the error label and chat script, then stops early if
    ''' required settings are missing, so neither the support-user script nor the department list is
    ''' produced in that case. The captcha code and the configuration are created only on the first,
    ''' non-postback request, so postbacks keep the stored code for the validator to compare
    ''' against.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblError.Text = String.Empty
        litScript.Text = String.Empty
        ' CheckSettings reports problems only through lblError, which is why its text is tested
        ' right after the call.
        CheckSettings()
        If Not String.IsNullOrEmpty(lblError.Text) Then Return

        LoadSupportUsers()

        If Not Page.IsPostBack Then
            Session("CaptchaImageText") = GenerateRandomCode()
            LoadConfig()
        End If
    End Sub


    ''' <summary>
    ''' Builds a six-digit numeric string from a cryptographic generator, one digit per pass of the
    ''' outer loop.
    ''' </summary>
    Private Function GenerateRandomCode() As String
        Dim s As String = String.Empty
        Dim buffer(0) As Byte

        Using random As RandomNumberGenerator = RandomNumberGenerator.Create()
            For i As Integer = 0 To 5
                ' Bytes 250–255 are drawn again, so only 0–249 are used; those 250 values map
                ' evenly onto ten digits, 25 each, whereas accepting all 256 would make 0–5
                ' slightly more likely. Example: byte 137 gives digit 7, and byte 252 is
                ' discarded.
                Do
                    random.GetBytes(buffer)
                Loop While buffer(0) >= 250
                s = String.Concat(s, (buffer(0) Mod 10).ToString())
            Next
        End Using

        Return s
    End Function


    ''' <summary>
    ''' Server-side validator handler that passes only when the typed value exactly matches the
    ''' stored code.
    ''' </summary>
    Protected Sub CheckCaptcha(ByVal sender As Object, ByVal e As ServerValidateEventArgs)
        If e.Value.Equals(Convert.ToString(Session("CaptchaImageText"))) Then
            e.IsValid = True
            Return
        End If

        ' On a mismatch a fresh code replaces the stored one, so each wrong answer forces a new
        ' code instead of allowing repeated guesses at the same one.
        Session("CaptchaImageText") = GenerateRandomCode()
        e.IsValid = False
    End Sub

    ''' <summary>
    ''' Collects one message for each required setting that is missing or empty. Each message ends
    ''' in "&lt;br/&gt;", so several show on separate lines. When all three settings are present it
    ''' writes an empty string, and that empty label is what lets Page_Load proceed.
    ''' </summary>
    Private Sub CheckSettings()
        Dim liveUserGroupKey = GetSetting(SettingNames.LiveUserGroupKey)
        Dim authenticationUserName = GetSetting(SettingNames.AuthenticationUserName)
        Dim authenticationPassword = GetSetting(SettingNames.AuthenticationPassword)
        Dim err = String.Empty

        If String.IsNullOrEmpty(liveUserGroupKey) Then
            err &= AppendError("Live Support GroupName is not set")
        End If

        If String.IsNullOrEmpty(authenticationPassword) Then
            err &= AppendError("Authentication password is not set")
        End If


        If String.IsNullOrEmpty(authenticationUserName) Then
            err &= AppendError("Authentication username is not set")
        End If

        lblError.Text = err
    End Sub


    ''' <summary>
    ''' Emits a jQuery ready script that registers every user of every department with the client
    ''' chat object as a user key and department id pair, then calls init(). A user who belongs to
    ''' two departments is registered once per department.
    ''' </summary>
    Private Sub LoadSupportUsers()
        Dim sb = New StringBuilder()
        Dim err = String.Empty
        Dim departments = LiveSupportRepository.GetDepartmentList()

        If Not String.IsNullOrEmpty(err) Then Return

        sb.Append("<script>$(document).ready(function () {")

        For Each department In departments
            For Each departmentUser In department.DepartmentUsers
                sb.AppendFormat("_LSCHAT.addSupportUser(""{0}"",""{1}"");", departmentUser.UserKey, department.DepartmentID)
            Next
        Next

        sb.Append(" init();});</script>")
        litScript.Text = sb.ToString()
    End Sub


    ''' <summary>
    ''' Returns an empty string when the setting row is absent, so callers treat a missing setting
    ''' and an empty value the same way.
    ''' </summary>
    Private Function GetSetting(ByVal name As String) As String
        Dim setting = LiveSupportRepository.GetSetting(name)
        Dim value As String = String.Empty
        If Not setting Is Nothing Then value = setting.Value
        Return value
    End Function


    ''' <summary>
    ''' Shared, so it can be called without a page instance. The trailing break tag lets messages be
    ''' joined with &amp;= and still display one per line.
    ''' </summary>
    Public Shared Function AppendError(ByVal err As String) As String
        Return String.Concat(err, "<br/>")
    End Function


    ''' <summary>
    ''' Logs in with the configured service account and succeeds only when the login status is OK
    ''' and the account is an admin or a manager; its access token is then stored in SessionKey. The
    ''' login result is handed back through ByRef even on failure, so callers can inspect its
    ''' status. The method overwrites lblError with its own outcome.
    ''' </summary>
    Private Function CheckAuthentication(ByRef omlogin As OMLogin) As Boolean

        Dim authenticationUserName = GetSetting(SettingNames.AuthenticationUserName)
        Dim authenticationPassword = GetSetting(SettingNames.AuthenticationPassword)
        Dim isNotValid As Boolean
        Dim err = String.Empty
        Dim adminOrManager As Boolean = False

        If String.IsNullOrEmpty(authenticationUserName) Then
            AppendError("Authentication username is not set")
            isNotValid = True
        End If

        If String.IsNullOrEmpty(authenticationPassword) Then
            AppendError("Authentication password is not set")
            isNotValid = True
        End If

        If Not isNotValid Then
            omlogin = LSPro.ValidateUser(authenticationUserName, authenticationPassword)
            If (omlogin IsNot Nothing) Then
                ' Failure is assumed once a login object exists, and only the admin-or-manager
                ' path below clears it. So an OK login for an ordinary user still yields "Invalid
                ' authentication user".
                isNotValid = True

                If omlogin.Status = OM.LoginStatus.OK Then
                    'check admin user
                    adminOrManager = LSPro.IsAdminUser(omlogin.AccessToken)

                    'check manager user
                    If Not adminOrManager Then
                        adminOrManager = LSPro.IsManagerUser(omlogin.AccessToken)
                    End If

                    If adminOrManager Then
                        SessionKey.Value = omlogin.AccessToken
                        isNotValid = False
                    End If
                End If
                If isNotValid Then
                    err = AppendError("Invalid authentication user")
                End If
            Else
                ' A Nothing result from ValidateUser is reported as a connection failure rather
                ' than as bad credentials.
                err = AppendError("Link server sql not connect")
                isNotValid = True
            End If
        End If

        lblError.Text = err
        Return Not isNotValid
    End Function

    ''' <summary>
    ''' On the first load this authenticates, stores the company name in the shared COMPANYNAME that
    ''' the header control reads, and fills the department list. Every department is labelled
    ''' "(Offline)" at this point.
    ''' </summary>
    Private Sub LoadConfig()
        Dim err = String.Empty
        If String.IsNullOrEmpty(err) Then
            Dim omlogin As OMLogin = Nothing
            If CheckAuthentication(omlogin) Then
                If omlogin IsNot Nothing Then
                    COMPANYNAME = LSPro.GetCompanyName(omlogin.AccessToken)
                End If

                'load department
                Dim departments = LiveSupportRepository.GetAllDepartments()
                ddlDepartment.DataSource = (From d In departments _
                                            Select New With {.DepartmentName = d.DepartmentName & " (Offline)", d.DepartmentID}).ToList()

                ddlDepartment.DataTextField = "DepartmentName"
                ddlDepartment.DataValueField = "DepartmentID"
                ddlDepartment.DataBind()
                ' Inserted after DataBind because binding replaces the item list. Its value "0" is
                ' what Register passes to FindDepartment when the visitor picks nothing.
                ddlDepartment.Items.Insert(0, New ListItem("-- Select the Department --", "0"))
            End If
        Else
            lblError.Text = err
        End If
    End Sub

    ''' <summary>
    ''' Handles a valid submission. It authenticates the service account, creates or refreshes a
    ''' temporary visitor account in the configured group keyed by the lowercased email, logs in as
    ''' that visitor and hands the composed question to SendOffLineMessage. If a department user is
    ''' online, the visitor is forwarded to the chat page instead. Any failure leaves its message in
    ''' lblError.
    ''' </summary>
    Private Sub Register()
        Dim department = LiveSupportRepository.FindDepartment(CInt(ddlDepartment.SelectedValue))
        Dim departmentName = String.Empty, err = String.Empty, isNotValid As Boolean
        Dim authenticationUserName = GetSetting(SettingNames.AuthenticationUserName)
        Dim authenticationPassword = GetSetting(SettingNames.AuthenticationPassword)

        If department Is Nothing Then
            err = AppendError("Department is required")
            isNotValid = True
        End If

        Dim omlogin As OMLogin = Nothing
        If Not isNotValid Then
            ' The return value is ignored here because only the login status matters, so a valid
            ' non-admin service account still reaches the status check below.
            CheckAuthentication(omlogin)
            If omlogin IsNot Nothing Then
                If omlogin.Status <> OM.LoginStatus.OK Then
                    err = AppendError("Invalid authentication user")
                    isNotValid = True
                End If
            Else
                err = AppendError("Link server sql not connect")
                isNotValid = True
            End If
        End If

        If Not isNotValid And Not IsNothing(omlogin) Then
            If omlogin.Status = OM.LoginStatus.OK Then
                departmentName = department.DepartmentName
                Dim userName = LCase(Email.Text)
                ' A fresh random password is made for each submission: 16 bytes encode to 24
                ' Base64 characters, so with the "LS_" prefix it is 27 characters long.
                Dim key(15) As Byte
                Using random As RandomNumberGenerator = RandomNumberGenerator.Create()
                    random.GetBytes(key)
                End Using
                Dim password = "LS_" & Convert.ToBase64String(key)
                Dim phoneNo = Phone.Text
                Dim displayName = String.Empty
                Dim omuser As User = Nothing
                Dim liveUserGroupNameKey As String = GetSetting(SettingNames.LiveUserGroupKey)
                'get allowed group
                Dim liveUserGroup As Group = (From g As Group In LSPro.GetAllGroups(omlogin.AccessToken) _
                                            Where g.GroupKey = liveUserGroupNameKey).FirstOrDefault

                If liveUserGroup Is Nothing Then
                    err = AppendError("Live User GroupName does not exist")
                    isNotValid = True
                End If
                '***** check temp user *****'
                If Not isNotValid Then
                    '***** get temp user *****'
                    omuser = (From u As User In LSPro.GetAllUsers(omlogin.AccessToken) _
                              Where u.GroupName = liveUserGroup.GroupName AndAlso LCase(u.UserName) = userName).FirstOrDefault
                    displayName = String.Format("{0} (Visitor)", Name.Text)

                    If omuser Is Nothing Then
                        '***** create new temp user *****'
                        Try

                            LSPro.CreateUser(omlogin.AccessToken, userName, password, Email.Text, False, liveUserGroup.GroupName, displayName, OM.Gender.None, phoneNo)
                        Catch ex As Exception
                            err = AppendError(ex.Message)
                            isNotValid = True
                        End Try
                    Else
                        '***** update temp user *****'
                        omuser.UserName = userName
                        ' An existing visitor account gets the new password too, which is what
                        ' lets the Login call below succeed with it.
                        omuser.Password = password
                        omuser.Email = Email.Text
                        omuser.DisplayName = displayName
                        omuser.Gender = OM.Gender.None
                        omuser.GroupName = liveUserGroup.GroupName
                        omuser.Phone = phoneNo
                        LSPro.UpdateUser(omlogin.AccessToken, omuser.UserKey, omuser)

                    End If

                    If Not isNotValid Then
                        '***** after temp user is created, get temp user session key *****'
                        Dim tempUserSessionKey = String.Empty
                        ' From here omlogin is the visitor's login, so the UserKey passed to
                        ' RedirectChat is the visitor's key, not the service account's.
                        omlogin = LSPro.Login(userName, password)

                        If omlogin IsNot Nothing Then
                            '***** if temp user is invalid it can not send message *****'
                            If omlogin.Status = OM.LoginStatus.InvalidUser Then
                                err = AppendError("Temp user invalid")
                                isNotValid = True
                            Else
                                tempUserSessionKey = omlogin.AccessToken
                            End If
                        Else
                            err = AppendError("Link server sql not connect")
                            isNotValid = True
                        End If

                        '***** can not send offline message, if don't get session key *****'
                        If String.IsNullOrEmpty(tempUserSessionKey) Then
                            err = AppendError("Temp user session key is empty")
                            isNotValid = True
                        End If

                        ' Request(...) looks the name up across the query string, form, cookies
                        ' and server variables. When a value is present it is added as its own
                        ' line of the message.
                        Dim from = Request("from")
                        Dim sb = New StringBuilder()
                        sb.AppendFormat("Name: {0}", Name.Text).AppendLine()
                        sb.AppendFormat("Email: {0}", Email.Text).AppendLine()

                        If Not String.IsNullOrEmpty(Phone.Text) Then
                            sb.AppendFormat("Phone: {0}", Phone.Text).AppendLine()
                        End If

                        If Not String.IsNullOrEmpty(from) Then
                            sb.Append(from).AppendLine()
                        End If
                        sb.AppendFormat("Question: {0}", Question.Text)

                        ' isNotValid and err are passed ByRef. The callee sets isNotValid when no
                        ' department user is online, and that is what stops the chat redirect
                        ' below.
                        SendOffLineMessage(departmentName, tempUserSessionKey, sb.ToString(), isNotValid, err)

                        If Not isNotValid Then
                            RedirectChat(departmentName, omlogin.UserKey, Name.Text, sb.ToString(), tempUserSessionKey)
                        End If
                    End If
                End If

            End If
        End If

        lblError.Text = err
    End Sub


    ''' <summary>
    ''' Walks the users of the named department in their stored order and stops at the first one who
    ''' is online. If none is online, the message goes as a chat message to the first offline user,
    ''' the visitor session is logged out and the browser is sent to ThankYou.aspx. Example: with
    ''' users A, B and C and only C online, one online user is counted and the method returns
    ''' normally; with none online, A receives the message.
    ''' </summary>
    Private Sub SendOffLineMessage(ByVal departmentName As String, ByVal sessionKey As String, ByVal message As String, ByRef isNotValid As Boolean, ByRef err As String)
        Try
            Dim departments = LiveSupportRepository.GetDepartmentList()
            Dim onlineUsers = GetOnlineUsers(sessionKey)
            Dim onlineUser As OMUser = Nothing

            Dim noOfOnlineUser As Integer
            Dim defaultUserKey = String.Empty
            Dim userKey = String.Empty

            If onlineUsers IsNot Nothing Then
                For Each user As OMUser In onlineUsers
                    AppendLog("Online username : " & user.UserKey)
                Next
            End If

            AppendLog("Department name : " & departmentName)

            For Each department In departments
                If department.DepartmentName = departmentName Then

                    For Each departmentUser In department.DepartmentUsers
                        onlineUser = Nothing
                        If onlineUsers IsNot Nothing Then
                            userKey = departmentUser.UserKey
                            onlineUser = (From u As OMUser In onlineUsers Where u.UserKey = userKey).FirstOrDefault
                        End If

                        If onlineUser IsNot Nothing Then
                            noOfOnlineUser += 1
                            AppendLog("Available user " & noOfOnlineUser & " ---> " & departmentUser.UserKey)
                            Exit For
                        Else
                            ' Only offline users seen before an online one are candidates, and
                            ' only the first of them is kept.
                            If String.IsNullOrEmpty(defaultUserKey) Then
                                defaultUserKey = departmentUser.UserKey
                                AppendLog("First user : " & defaultUserKey)
                            End If
                        End If
                    Next

                End If
            Next

            AppendLog("NoOfOnlineUsers: " & noOfOnlineUser)
            ' isNotValid is set even when a message was sent, so the caller never opens a chat
            ' without an online agent. For a department with no users, nothing is sent and no
            ' error text is added.
            If noOfOnlineUser <= 0 Then
                isNotValid = True
                If Not String.IsNullOrEmpty(defaultUserKey) Then
                    OM.LSPro.SendMessage(sessionKey, OM.Commands.LS_MODE.Chat, defaultUserKey, message)
                    OM.LSPro.Logout(sessionKey)
                    Response.Redirect("ThankYou.aspx")
                End If
            End If

        Catch ex As Exception
            AppendLog("Error SendOffLineMessage: " & ex.Message)
            err &= AppendError(ex.Message)
            isNotValid = True
        End Try

    End Sub


    ''' <summary>
    ''' Reduces the online user list to bare user keys. Any exception yields Nothing, which the
    ''' caller treats the same as nobody being online.
    ''' </summary>
    Private Function GetOnlineUsers(ByVal sessionKey As String) As List(Of OMUser)
        Dim onlineUsers As List(Of OMUser) = Nothing
        Try
            onlineUsers = (From u As User In LSPro.GetOnlineUsers(sessionKey) Select New OMUser With {.UserKey = u.UserKey}).ToList()
        Catch ex As Exception

        End Try

        Return onlineUsers
    End Function


    ''' <summary>
    ''' Replaces the page output with a form that posts the department, visitor key, session key,
    ''' display name and question to Chat.aspx and submits itself on load, so these values travel in
    ''' a POST body rather than the URL. Each value is HTML-encoded so quotes cannot end the
    ''' attribute, and Response.End stops the normal page rendering.
    ''' </summary>
    Private Sub RedirectChat(ByVal departmentName As String, ByVal tempUserKey As String, ByVal tempUserDisplayName As String, q As String, ByVal sessionKey As String)
        Dim sb = New StringBuilder()
        sb.Append("<html><body>")
        sb.AppendFormat("<form  method=""post"" action=""{0}"" name=""{1}"">", "Chat.aspx", "LiveSupport")
        sb.AppendFormat("<input type=""hidden"" name=""{0}"" value=""{1}"">", "DepartmentName", Server.HtmlEncode(departmentName))
        sb.AppendFormat("<input type=""hidden"" name=""{0}"" value=""{1}"">", "UserKey", Server.HtmlEncode(tempUserKey))
        sb.AppendFormat("<input type=""hidden"" name=""{0}"" value=""{1}"">", "SessionKey", Server.HtmlEncode(sessionKey))
        sb.AppendFormat("<input type=""hidden"" name=""{0}"" value=""{1}"">", "DisplayName", Server.HtmlEncode(tempUserDisplayName))
        sb.AppendFormat("<input type=""hidden"" name=""{0}"" value=""{1}"">", "q", Server.HtmlEncode(q))
        sb.AppendLine("</form>")
        sb.Append("<script>document.forms[0].submit();</script>")
        sb.Append("</body></html>")
        Response.Write(sb.ToString())
        Response.End()
    End Sub


    ''' <summary>
    ''' Page.IsValid reflects all page validators, so Register runs only when every one of them
    ''' passes.
    ''' </summary>
    Private Sub Submit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Submit.Click
        If Page.IsValid Then
            Register()
        End If
    End Sub

    ''' <summary>
    ''' Appends a timestamped entry, followed by a blank line, to a per-day file named from the
    ''' month, day and year under Files/logs beside the page, creating the folder if needed. Any
    ''' failure is swallowed, so logging never interrupts the request.
    ''' </summary>
    Private Sub AppendLog(ByVal value As String)
        Try

            Dim folderPath As String = Path.Combine(Server.MapPath("."), "Files/logs")

            If Not My.Computer.FileSystem.DirectoryExists(folderPath) Then
                My.Computer.FileSystem.CreateDirectory(folderPath)
            End If
            Dim logPath = Path.Combine(folderPath, "LSLog_" & Now.ToString("MM_dd_yyyy") & ".txt")
            value = Now & " ---> " & value & System.Environment.NewLine & System.Environment.NewLine
            My.Computer.FileSystem.WriteAllText(logPath, value, True)
        Catch ex As Exception

        End Try
    End Sub

End Class
