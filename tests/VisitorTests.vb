Imports System.Drawing

<Collection("Site")>
Public Class VisitorTests
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' Admin and visitor are separate Browser instances created against the same fixture.
    ''' </summary>
    Private ReadOnly admin As Browser
    Private ReadOnly visitor As Browser

    Public Sub New(site As SiteFixture)
        Me.site = site
        ' xUnit builds a new instance for every test, so this Reset gives each test the stub state
        ' file and empty tables while all share one running site.
        site.Reset()
        admin = New Browser(site)
        visitor = New Browser(site)
    End Sub

    <Fact>
    Public Sub FormReportsEachMissingSetting()
        Dim page = visitor.GetPage("Default.aspx")
        ' With no settings saved, the three messages appear in this exact order, each ending in
        ' <br/>, and no operator script is emitted.
        Assert.Contains("Live Support GroupName is not set<br/>Authentication password is not set<br/>Authentication username is not set<br/>", page)
        Assert.DoesNotContain("_LSCHAT.addSupportUser", page)
    End Sub

    <Theory>
    <InlineData("paul", "paul-pass", "Invalid authentication user")>
    <InlineData("admin", "wrong", "Invalid authentication user")>
    <InlineData("", "", "Link server sql not connect")>
    Public Sub FormReportsAuthenticationUserThatCannotServe(userName As String, password As String, message As String)
        admin.SetUpSales()
        ' The empty-name case deletes the state file instead of posting settings, so the expected
        ' message differs from the two credential cases.
        If userName = "" Then
            File.Delete(site.ServerFile)
        Else
            ' Fields are passed as alternating name and value arguments.
            admin.Post("AjaxRequest.aspx?mode=savesetting", "LiveUserGroupKey", "grp-visitors", "AuthenticationUserName", userName, "AuthenticationPassword", password)
        End If
        Dim page = visitor.GetPage("Default.aspx")
        Assert.Contains(message, page)
        ' When authentication fails, the department must not be offered.
        Assert.DoesNotContain("Sales (Offline)", page)
    End Sub

    <Fact>
    Public Sub FormListsDepartmentsOfflineWithTheirOperators()
        Dim id = admin.SetUpSales()
        Dim page = visitor.GetPage("Default.aspx?from=http%3A%2F%2Fshop.example%2F")
        Assert.Contains(String.Format("<option value=""{0}"">Sales (Offline)</option>", id), page)
        ' One addSupportUser call per operator, in this order, each tagged with the department id,
        ' then init().
        Assert.Contains(String.Format("_LSCHAT.addSupportUser(""usr-olga"",""{0}"");_LSCHAT.addSupportUser(""usr-oscar"",""{0}""); init();", id), page)
        Assert.Contains("Example Company - Live Support", page)
    End Sub

    <Fact>
    Public Sub CaptchaIsJpegImage()
        admin.SetUpSales()
        Dim contentType As String = Nothing
        ' also before the form has set a code, as after the session has ended
        visitor.GetBytes("Captcha.aspx", contentType)
        Assert.Equal("image/jpeg", contentType)
        visitor.GetPage("Default.aspx")
        ' The second fetch comes after Default.aspx has been loaded in the same visitor Browser.
        Dim image = visitor.GetBytes("Captcha.aspx", contentType)
        Assert.Equal("image/jpeg", contentType)
        ' Bytes are widened to Integer so the sequence compares equal to the Integer array
        ' literal.
        Assert.Equal({&HFF, &HD8}, image.Take(2).Select(Function(b) CInt(b)))
    End Sub

    <Fact>
    Public Sub WrongCaptchaMakesNoVisitorAccount()
        Dim id = admin.SetUpSales()
        ' Name and value pairs for the form; only the captcha code is deliberately wrong.
        Dim fields = {"Name", "Vera", "Email", "vera@example.com", "Phone", "", "ddlDepartment", id.ToString(),
                      "Question", "Do you ship abroad?", "txtCaptchaCode", "wrong", "SessionKey", ""}
        Assert.Contains("The code does not match", visitor.Submit("Default.aspx", fields))
        ' the form sent after its session has ended
        Assert.Contains("The code does not match", New Browser(site).SubmitForm(visitor.GetPage("Default.aspx"), fields))
        ' After both rejected submissions, the state file must still hold no User with the
        ' visitor's e-mail.
        Assert.DoesNotContain(site.Server().Elements("User"), Function(u) u.@UserName = "vera@example.com")
    End Sub

    <Fact>
    Public Sub BadgeAndCheckOnlineFollowOperators()
        admin.SetUpSales()
        Assert.Equal("false", visitor.GetPage("AjaxRequest.aspx?mode=checkonline"))
        Dim offline = BadgeColor()
        ' While no operator is online the sampled badge pixel is grey, all three channels equal.
        Assert.True(offline.R = offline.G AndAlso offline.G = offline.B)

        site.SetOnline("usr-oscar")
        Assert.Equal("true", visitor.GetPage("AjaxRequest.aspx?mode=checkonline"))
        Dim online = BadgeColor()
        ' Once an operator is online, the pixel's green must exceed its red by more than 50.
        Assert.True(online.G > online.R + 50)
    End Sub

    Private Function BadgeColor() As Color
        Dim contentType As String = Nothing
        Dim image = visitor.GetBytes("LiveSupport.aspx", contentType)
        Assert.Equal("image/png", contentType)
        ' Decodes the PNG with System.Drawing and samples the single pixel at (3, 3).
        Return New Bitmap(New MemoryStream(image)).GetPixel(3, 3)
    End Function
End Class
