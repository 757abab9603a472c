''' <summary>
''' Drives the admin pages over HTTP through Browser, against the site fixture shared by the Site
''' collection, whose test classes xUnit does not run in parallel. The tests cover sign-in by role,
''' an unreachable messaging server, session expiry for pages and Ajax calls, saving and reading
''' back settings, and the group and user lists. They also cover department validation and the save,
''' edit and delete cycle, checking database rows directly through the fixture's Sql.
''' </summary>
<Collection("Site")>
Public Class AdminConsoleTests
    Private ReadOnly site As SiteFixture
    Private ReadOnly admin As Browser

    Public Sub New(site As SiteFixture)
        Me.site = site
        ' xUnit creates a new instance for each test, so Reset runs before every test while the
        ' fixture itself lives for the whole collection.
        site.Reset()
        admin = New Browser(site)
    End Sub

    <Fact>
    Public Sub AdminSignsInToSettingsWithSnippetForThisHost()
        Dim page = admin.Submit("Admin.aspx", "Username", "admin", "Password", "admin-pass")
        Assert.EndsWith("/LiveSupport/Setting.aspx", admin.Url.AbsolutePath)
        ' The settings page must embed a script snippet naming this site's own address and port,
        ' with the quotes HTML-encoded as &#39;.
        Assert.Contains(String.Format("var om_url = &#39;http://127.0.0.1:{0}/LiveSupport&#39;;", site.Port), page)
    End Sub

    <Fact>
    Public Sub ManagerSignsIn()
        admin.Submit("Admin.aspx", "Username", "manager", "Password", "manager-pass")
        ' A manager lands on the settings page as well; only the end of the path is checked.
        Assert.EndsWith("/Setting.aspx", admin.Url.AbsolutePath)
    End Sub

    <Theory>
    <InlineData("admin", "wrong")>
    <InlineData("paul", "paul-pass")>
    Public Sub WrongPasswordOrPlainUserIsInvalidLogin(userName As String, password As String)
        ' A wrong password and a valid account that the test treats as a plain user must both stay
        ' on the login page with the same message.
        Dim page = admin.Submit("Admin.aspx", "Username", userName, "Password", password)
        Assert.EndsWith("/Admin.aspx", admin.Url.AbsolutePath)
        Assert.Contains(">Invalid Login<", page)
    End Sub

    <Fact>
    Public Sub ServerUnreachableIsReported()
        ' Removing the server's data file makes the messaging server unreachable; the page must
        ' report this instead of failing.
        File.Delete(site.ServerFile)
        Dim page = admin.Submit("Admin.aspx", "Username", "admin", "Password", "admin-pass")
        Assert.Contains(">Link server not connected<", page)
    End Sub

    <Fact>
    Public Sub LogoutEndsSession()
        admin.SignInAdmin()
        admin.GetPage("Logout.aspx")
        Assert.EndsWith("/Admin.aspx", admin.Url.AbsolutePath)
        ' Asking for the settings page again after logout must redirect to login, which shows the
        ' session was ended and not just that the page changed.
        admin.GetPage("Setting.aspx")
        Assert.EndsWith("/Admin.aspx", admin.Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub WithoutSessionSettingsGoToLoginAndAjaxExpires()
        admin.GetPage("Setting.aspx")
        Assert.EndsWith("/Admin.aspx", admin.Url.AbsolutePath)
        ' Ajax calls without a session answer with a JSON Error instead of a redirect.
        Assert.Equal("SESSION EXPIRED", admin.Json("AjaxRequest.aspx?mode=settinglist")("Error"))
    End Sub

    <Fact>
    Public Sub SettingsAreRequiredThenSavedAndReadBack()
        admin.SignInAdmin()
        ' An empty AuthenticationUserName must be rejected even when the other fields are present.
        Dim r = admin.Json("AjaxRequest.aspx?mode=savesetting", "LiveUserGroupKey", "grp-visitors", "AuthenticationUserName", "", "AuthenticationPassword", "x")
        Assert.Contains("AuthenticationUserName is required", r("Error"))
        r = admin.Json("AjaxRequest.aspx?mode=savesetting", "LiveUserGroupKey", "grp-visitors", "AuthenticationUserName", "admin", "AuthenticationPassword", "admin-pass")
        ' An empty Error string means the save succeeded.
        Assert.Equal("", r("Error"))
        ' Turns the Result array of name/value objects into a dictionary; a repeated name would
        ' make ToDictionary throw.
        Dim settings = CType(admin.Json("AjaxRequest.aspx?mode=settinglist")("Result"), Object()).ToDictionary(Function(s) CStr(s("Name")), Function(s) CStr(s("Value")))
        Assert.Equal("grp-visitors", settings("LiveUserGroupKey"))
        Assert.Equal("admin", settings("AuthenticationUserName"))
        Assert.Equal("admin-pass", settings("AuthenticationPassword"))
    End Sub

    <Fact>
    Public Sub ListsGroupsAndUsersOfServer()
        admin.SignInAdmin()
        ' Groups and users come from the messaging server's data, not from the database.
        Dim groups = CType(admin.Json("AjaxRequest.aspx?mode=grouplist")("Result"), Object())
        Assert.Contains("Live Visitors", groups.Select(Function(g) CStr(g("GroupName"))))
        Dim users = CType(admin.Json("AjaxRequest.aspx?mode=userslist")("Result"), Object())
        Assert.Contains("usr-olga", users.Select(Function(u) CStr(u("UserKey"))))
    End Sub

    <Theory>
    <InlineData("", "usr-olga", "Department name is required")>
    <InlineData("a100", "usr-olga", "Department name must be under 100 characters")>
    <InlineData("Sales", "usr-olga", "Department name already exist")>
    <InlineData("Support", "", "Select any one user")>
    <InlineData("Support", "usr-nobody", "User does not exist")>
    Public Sub DepartmentRules(name As String, user As String, message As String)
        ' Sales already exists before each case, which the duplicate-name case relies on.
        admin.SetUpSales()
        ' a100 is a marker for a 100-character name, since InlineData takes constants; 100
        ' characters must already be rejected.
        If name = "a100" Then name = New String("a"c, 100)
        ' id 0 asks for a new department; each searchablems2side__dx field carries one selected
        ' user key.
        Dim r = admin.Json("AjaxRequest.aspx?mode=savedepartment", "id", "0", "DepartmentName", name, "searchablems2side__dx", user)
        Assert.Contains(message, r("Error"))
    End Sub

    <Fact>
    Public Sub DepartmentSavedReadEditedAndDeleted()
        Dim id = admin.SetUpSales()
        Dim department = admin.Json("AjaxRequest.aspx?mode=depatment", "id", id)("Result")
        Assert.Equal("Sales", department("DepartmentName"))
        ' The users must come back as Olga then Oscar, so this check depends on their order.
        Assert.Equal({"Olga Operator", "Oscar Operator"}, CType(department("DepartmentUsers"), Object()).Select(Function(u) CStr(u("DisplayName"))))

        ' it keeps its own name
        Dim r = admin.Json("AjaxRequest.aspx?mode=savedepartment", "id", id, "DepartmentName", "Sales", "searchablems2side__dx", "usr-manager")
        Assert.Equal("", r("Error"))
        department = admin.Json("AjaxRequest.aspx?mode=depatment", "id", id)("Result")
        ' Saving replaces the user list: both operators are gone and only usr-manager remains.
        Assert.Equal({"usr-manager"}, CType(department("DepartmentUsers"), Object()).Select(Function(u) CStr(u("UserKey"))))

        admin.Json("AjaxRequest.aspx?mode=deletedepartment", "id", id)
        Assert.Empty(CType(admin.Json("AjaxRequest.aspx?mode=depatmentlist")("Result"), Object()))
        ' Sql gives one line per row ending in LF, so an empty string means no department user
        ' rows are left.
        Assert.Equal("", site.Sql("SELECT UserKey FROM DepartmentUsers;"))
    End Sub
End Class
