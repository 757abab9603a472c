''' <summary>
''' Exercises the visitor side: Chat.aspx, the Service.aspx command endpoint chosen by type, and the
''' scheduler page. Two browsers keep the admin session and the visitor apart. Each test starts from
''' a reset site with the Sales department of two operators and a visitor usr-vera. It then checks
''' the result in the server's XML (messages and users) and in the database (chat sessions and
''' per-operator counts).
''' </summary>
<Collection("Site")>
Public Class ChatTests
    Private ReadOnly site As SiteFixture
    Private ReadOnly admin As Browser
    Private ReadOnly visitor As Browser
    Private ReadOnly sales As Integer
    Private ReadOnly token As String

    Public Sub New(site As SiteFixture)
        Me.site = site
        site.Reset()
        admin = New Browser(site)
        visitor = New Browser(site)
        sales = admin.SetUpSales()
        ' AddVisitor's result is sent as sessionkey in service calls; its time argument is set two
        ' days back in the scheduler test.
        token = site.AddVisitor("usr-vera", Now)
    End Sub

    Private Function ChatsOf(userKey As String) As Integer
        Dim users = CType(admin.Json("AjaxRequest.aspx?mode=depatment", "id", sales)("Result")("DepartmentUsers"), Object())
        ' ChatSessions here is the operator's open-chat count from the department JSON; Single
        ' throws if the key is missing or repeated.
        Return users.Single(Function(u) u("UserKey") = userKey)("ChatSessions")
    End Function

    Private Function Messages(mode As String) As IEnumerable(Of XElement)
        ' Reads straight from the server's XML; Mode holds the LS_MODE name, such as Chat or Buzz.
        Return site.Server().Elements("Message").Where(Function(m) m.@Mode = mode)
    End Function

    Private Sub SendChat(customerToken As String, customerKey As String, message As String)
        ' type=0 matches LS_MODE.Chat, so these posts appear as messages with Mode Chat.
        visitor.Post("Service.aspx?type=0", "sessionkey", customerToken, "touser", "usr-olga", "message", message, "userkey", customerKey, "departmentid", sales)
    End Sub

    <Fact>
    Public Sub ChatWithoutKeysGoesToForm()
        visitor.GetPage("Chat.aspx")
        Assert.EndsWith("/LiveSupport/Default.aspx", visitor.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub ChatListsOperatorsFewestChatsFirst()
        ' type=202 raises usr-olga's count from 0 to 1 while usr-oscar stays at 0.
        visitor.Post("Service.aspx?type=202", "sessionkey", token, "touser", "usr-olga")
        Assert.Equal(1, ChatsOf("usr-olga"))
        Dim page = visitor.Post("Chat.aspx", "DepartmentName", "Sales", "UserKey", "usr-vera", "SessionKey", token, "DisplayName", "Vera", "q", "Question: Do you ship abroad?")
        ' Expected script: visitor key, name and token as EncKey, then the support users with the
        ' fewest chats first, so oscar (0) comes before olga (1), each with the Sales id.
        Assert.Contains(String.Format("_LSCHAT.UserKey=""usr-vera"";_LSCHAT.DisplayName=""Vera"";_LSCHAT.EncKey=""{1}"";_LSCHAT.init();_LSCHAT.addSupportUser(""usr-oscar"",""{0}"");_LSCHAT.addSupportUser(""usr-olga"",""{0}"");", sales, token), page)
        ' The posted question is echoed into a value attribute.
        Assert.Contains("value=""Question: Do you ship abroad?""", page)
    End Sub

    <Fact>
    Public Sub ServiceListsOnlineUsers()
        ' Only online users are listed: olga after SetOnline, and vera, which the test expects
        ' AddVisitor to leave online, but not oscar.
        site.SetOnline("usr-olga")
        Dim online = visitor.GetPage("Service.aspx?type=102&sessionkey=" & token)
        Assert.Contains("""UserKey"":""usr-olga""", online)
        Assert.Contains("""UserKey"":""usr-vera""", online)
        Assert.DoesNotContain("usr-oscar", online)
    End Sub

    <Fact>
    Public Sub MessagesReachOperatorAndRecordOneChatSession()
        SendChat(token, "usr-vera", "Hello")
        SendChat(token, "usr-vera", "Anyone there?")
        Assert.Equal({"Hello", "Anyone there?"}, Messages("Chat").Where(Function(m) m.@From = "usr-vera" AndAlso m.@To = "usr-olga").Select(Function(m) m.Value))
        ' Two messages must leave exactly one session row: one line of output ending in LF.
        Assert.Equal("usr-vera|usr-olga" & vbLf, site.Sql("SELECT CustomerKey || '|' || OperatorKey FROM ChatSessions;"))
    End Sub

    <Fact>
    Public Sub BuzzStatusAndNoOperationReachServer()
        visitor.Post("Service.aspx?type=15", "sessionkey", token, "touser", "usr-olga")
        ' A buzz with an empty touser must send nothing, since only the buzz to usr-olga is
        ' expected.
        visitor.Post("Service.aspx?type=15", "sessionkey", token, "touser", "")
        ' type 15 matches LS_MODE.Buzz, 11 ChangeStatus and 16 NoOperation; the status text
        ' becomes the message body.
        visitor.Post("Service.aspx?type=11", "sessionkey", token, "status", "Away")
        visitor.Post("Service.aspx?type=16", "sessionkey", token)
        Assert.Equal({"usr-olga"}, Messages("Buzz").Select(Function(m) m.@To))
        Assert.Equal({"Away"}, Messages("ChangeStatus").Select(Function(m) m.Value))
        Assert.Single(Messages("NoOperation"), Function(m) m.@From = "usr-vera")
    End Sub

    <Fact>
    Public Sub LogoutDeletesVisitorAndChatSessionsAndLowersCount()
        visitor.Post("Service.aspx?type=202", "sessionkey", token, "touser", "usr-olga")
        SendChat(token, "usr-vera", "Bye soon")
        ' a logout without the visitor's own session key leaves the account
        visitor.Post("Service.aspx?type=10", "userkey", "usr-vera", "touser", "usr-olga")
        Assert.Contains(site.Server().Elements("User"), Function(u) u.@UserKey = "usr-vera")
        ' With its session key the logout answers true, removes the visitor from the server,
        ' deletes its chat sessions and brings olga's count from 1 back to 0.
        Assert.Equal("true", visitor.Post("Service.aspx?type=10", "sessionkey", token, "userkey", "usr-vera", "touser", "usr-olga"))
        Assert.DoesNotContain(site.Server().Elements("User"), Function(u) u.@UserKey = "usr-vera")
        Assert.Equal("", site.Sql("SELECT CustomerKey FROM ChatSessions;"))
        Assert.Equal(0, ChatsOf("usr-olga"))
    End Sub

    <Fact>
    Public Sub SchedulerRemovesVisitorsOverADayOld()
        ' usr-old is added two days back, while usr-vera was added now and must survive the run.
        Dim oldToken = site.AddVisitor("usr-old", Now.AddDays(-2))
        visitor.Post("Service.aspx?type=202", "sessionkey", oldToken, "touser", "usr-olga")
        SendChat(oldToken, "usr-old", "Hello from yesterday")
        ' A wrong authentication password must make the scheduler report the error and remove no
        ' one.
        admin.Post("AjaxRequest.aspx?mode=savesetting", "LiveUserGroupKey", "grp-visitors", "AuthenticationUserName", "admin", "AuthenticationPassword", "wrong")
        Assert.Equal("Invalid authentication user<br/>", visitor.GetPage("Schduler.aspx"))
        Assert.Contains("usr-old", site.Server().Elements("User").Select(Function(u) u.@UserKey))
        admin.Post("AjaxRequest.aspx?mode=savesetting", "LiveUserGroupKey", "grp-visitors", "AuthenticationUserName", "admin", "AuthenticationPassword", "admin-pass")
        Assert.Equal("Done", visitor.GetPage("Schduler.aspx"))
        Dim keys = site.Server().Elements("User").Select(Function(u) u.@UserKey)
        Assert.DoesNotContain("usr-old", keys)
        Assert.Contains("usr-vera", keys)
        Assert.Contains("usr-olga", keys)
        Assert.Equal("", site.Sql("SELECT CustomerKey FROM ChatSessions;"))
        ' The old visitor's session is gone and olga's count, raised to 1 by the type 202 call, is
        ' back to 0.
        Assert.Equal(0, ChatsOf("usr-olga"))
    End Sub
End Class
