''' <summary>
''' Checks, on the shared site, that start-up created the plug-in database and that Admin.aspx
''' serves a login form with three named fields.
''' </summary>
<Collection("Site")>
Public Class SiteStartTests
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    <Fact>
    Public Sub SiteStartsMakesPluginAppDataAndShowsLoginForm()
        Assert.True(site.AppDataMadeAtStart)
        Dim page = New Browser(site).GetPage("Admin.aspx")
        Assert.Contains("name=""Username""", page)
        Assert.Contains("name=""Password""", page)
        Assert.Contains("name=""Submit""", page)
    End Sub
End Class
