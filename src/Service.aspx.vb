Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports LiveSupportEntity

Public Class Service
    Inherits LiveSupportWebPage

    ''' <summary>
    ''' These are the numeric codes the client sends in the type parameter. A number not listed here
    ''' still converts, but it matches no Case, so nothing is written.
    ''' </summary>
    Public Enum LS_MODE As UShort
        Chat = 0
        Logout = 10
        Buzz = 15
        OnlineUsers = 102
        NoOperation = 16
        ChangeStatus = 11
        ChatSession = 201
        ChatSessionCnt = 202
    End Enum
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If String.IsNullOrEmpty(Request("type")) Then
            Return
        End If
        ' The string is converted as a number, so a non-numeric type throws an
        ' InvalidCastException here.
        Dim type = CType(Request("type"), LS_MODE)
        Select Case type
            Case LS_MODE.OnlineUsers
                Call GetOnlineUsers()
            Case LS_MODE.Logout
                Logout()
            Case LS_MODE.Chat
                SendMessage(type)
            Case LS_MODE.Buzz
                SendBuzz(type)
            Case LS_MODE.NoOperation
                SendNoOperation()
            Case LS_MODE.ChangeStatus
                SendStatus(type)
            Case LS_MODE.ChatSession
                Call SaveChatSession()
                ' The session is recorded first, because WriteContent calls Response.End, which
                ' stops the request.
                Me.WriteContent("{}")
            Case LS_MODE.ChatSessionCnt
                ' Passes True for the department user named in touser, whereas logout passes
                ' False.
                Call SaveChatSessionCount(True)
                Me.WriteContent("{}")
        End Select
    End Sub
    ''' <summary>
    ''' Allow to retrieve the requested setting value from database
    ''' </summary>
    ''' <param name="name">The setting name</param>
    ''' <returns>The setting value</returns>
    Private Function GetSetting(ByVal name As String) As String
        Dim setting = LiveSupportRepository.GetSetting(name)
        Dim value = String.Empty
        If setting IsNot Nothing Then
            value = setting.Value
        End If
        Return value
    End Function
    Private Sub SendStatus(ByVal type As LS_MODE)
        Dim sessionKey As String = Request("sessionkey")
        Dim fromUser As String
        fromUser = Request("from")
        Dim statusUser As String
        statusUser = Request("status")
        OM.LSPro.SendMessage(sessionKey, type, statusUser)
    End Sub

    Private Sub SendNoOperation()
        Dim sessionKey As String = Request("sessionkey")
        OM.LSPro.SendMessage(sessionKey, OM.Commands.LS_MODE.NoOperation, String.Empty)
    End Sub
    Private Sub SendBuzz(ByVal type As OM.Commands.LS_MODE)
        Dim toUser As String
        toUser = Request("touser")
        Dim sessionKey As String = Request("sessionkey")
        ' Nothing is sent when no target user is given.
        If String.IsNullOrEmpty(toUser) Then Return
        OM.LSPro.SendMessage(sessionKey, type, toUser, String.Empty)
    End Sub
    Private Sub Logout()
        Dim sessionKey As String = Request("sessionkey")
        Dim userKey As String = Request("userkey")
        ' The caller's own user key is looked up while the session key is still logged in.
        Dim ownUserKey As String = OM.LSPro.GetUserKey(sessionKey)
        Session.Abandon()
        OM.LSPro.Logout(sessionKey)
        Dim Username = GetSetting("AuthenticationUserName")
        Dim Password = GetSetting("AuthenticationPassword")
        Dim adminSessionKey As String = String.Empty
        Dim CheckAuthentication As Boolean = True
        Dim IsAdmin As Boolean = False
        Dim validUser = OM.LSPro.ValidateUser(Username, Password)
        If (validUser IsNot Nothing) AndAlso (validUser.Status = OM.LoginStatus.Success) Then
            IsAdmin = OM.LSPro.IsAdminUser(validUser.AccessToken)
            If IsAdmin = False Then
                IsAdmin = OM.LSPro.IsManagerUser(validUser.AccessToken)
            End If
            If IsAdmin = True Then
                adminSessionKey = validUser.AccessToken
                CheckAuthentication = False
            End If
        End If
        ' The user is deleted only if the admin login succeeded and the session's own key equals
        ' userkey, so a request naming a different userkey deletes nothing. The user's chat
        ' sessions are then removed and the operator counter is updated with False.
        If String.IsNullOrEmpty(adminSessionKey) = False AndAlso String.IsNullOrEmpty(ownUserKey) = False AndAlso ownUserKey = userKey Then
            OM.LSPro.DeleteUser(adminSessionKey, userKey)
            LiveSupportRepository.DeleteChatSession(userKey)
            Call SaveChatSessionCount(False)
        End If
        ' Returns true whether or not the deletion ran.
        Me.WriteContent("true")
    End Sub
    Private Sub GetOnlineUsers()
        Dim sessionKey As String = Request("sessionkey")
        Dim onlines = OM.LSPro.GetOnlineUsers(sessionKey)
        Me.WriteContent(Me.JsonSerialize(onlines))
    End Sub
    Private Sub SendMessage(ByVal type As LS_MODE)
        ' A missing groupchatkey becomes an empty string before it is passed to SendMessage.
        Dim groupSessionKey As String = Request("groupchatkey")
        If groupSessionKey Is Nothing Then
            groupSessionKey = String.Empty
        End If
        OM.LSPro.SendMessage(Request("sessionkey"), type, Request("touser"), Request("message"), groupSessionKey, "")
        ' After sending, the customer, operator and department session is stamped with the current
        ' time.
        Call Me.SaveChatSession()
        Me.WriteContent("{}")
    End Sub

    Private Sub SaveChatSession()
        Dim toUser As String = Request("touser")
        Dim customerKey As String = Request("userkey")
        ' Val reads the leading number, so "12abc" gives 12, and a missing or non-numeric value
        ' gives 0.
        Dim departmentID As Integer = CInt(Val(Request("departmentid")))
        ' An existing session for the same customer, operator and department is updated; otherwise
        ' a new record is created.
        Dim chatSession As ChatSessions = LiveSupportRepository.FindChatSession(customerKey, toUser, departmentID)
        If chatSession Is Nothing Then
            chatSession = New ChatSessions
        End If
        chatSession.CustomerKey = customerKey
        chatSession.OperatorKey = toUser
        chatSession.DepartmentID = departmentID
        chatSession.LastMessage = Now
        LiveSupportRepository.SaveChatSession(chatSession)
    End Sub
    Private Sub SaveChatSessionCount(ByVal incSessionCount As Boolean)
        Dim toUser As String = Request("touser")
        LiveSupportRepository.UpdateDepartmentUserChatSession(toUser, incSessionCount)
    End Sub
    Private Sub WriteContent(ByVal content As String)
        Response.Write(content)
        ' Response.End stops further processing, so callers must finish their work before calling
        ' this.
        Response.End()
    End Sub
    Private Function JsonSerialize(ByVal content As Object) As String
        ' A Nothing result is written as an empty JSON object rather than null.
        If content Is Nothing Then Return "{}"
        Dim js As Web.Script.Serialization.JavaScriptSerializer = New Web.Script.Serialization.JavaScriptSerializer()
        Return js.Serialize(content)
    End Function
End Class
