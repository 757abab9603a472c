Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

''' <summary>One person's browser on the site: keeps its cookies and follows redirects</summary>
Public Class Browser
    Private ReadOnly client As HttpClient
    Public Property Url As Uri

    Public Sub New(site As SiteFixture)
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(site.BaseUrl)}
    End Sub

    Public Function Send(request As HttpRequestMessage) As HttpResponseMessage
        Dim response = client.SendAsync(request).Result
        Url = response.RequestMessage.RequestUri
        Return response
    End Function

    Public Function GetPage(url As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Get, url)).Content.ReadAsStringAsync().Result
    End Function

    Public Function GetBytes(url As String, ByRef contentType As String) As Byte()
        Dim response = Send(New HttpRequestMessage(HttpMethod.Get, url))
        contentType = response.Content.Headers.ContentType.MediaType
        Return response.Content.ReadAsByteArrayAsync().Result
    End Function

    ''' <summary>Posts the fields, given as name, value, name, value...</summary>
    Public Function Post(url As String, ParamArray fields() As String) As String
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        For i = 0 To fields.Length - 1 Step 2
            pairs.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Dim request As New HttpRequestMessage(HttpMethod.Post, url) With {.Content = New FormUrlEncodedContent(pairs)}
        Return Send(request).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Opens the page and submits its form with the fields filled in</summary>
    Public Function Submit(url As String, ParamArray fields() As String) As String
        Return SubmitForm(GetPage(url), fields)
    End Function

    ''' <summary>Submits the form of a page, got by this browser or another, with the fields filled in</summary>
    Public Function SubmitForm(page As String, ParamArray fields() As String) As String
        Dim hidden = Regex.Matches(page, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").Cast(Of Match)().
            SelectMany(Function(m) {m.Groups(1).Value, WebUtility.HtmlDecode(m.Groups(2).Value)})
        Dim action = WebUtility.HtmlDecode(Regex.Match(page, "<form method=""post"" action=""([^""]*)""").Groups(1).Value)
        Return Post(action, hidden.Concat(fields).Concat({"Submit", "Submit"}).ToArray())
    End Function

    Public Function Json(url As String, ParamArray fields() As String) As Object
        Return New JavaScriptSerializer().DeserializeObject(Post(url, fields))
    End Function

    Public Sub SignInAdmin()
        Submit("Admin.aspx", "Username", "admin", "Password", "admin-pass")
    End Sub

    ''' <summary>As the admin: saves the settings and the department Sales with two operators; returns its id</summary>
    Public Function SetUpSales() As Integer
        SignInAdmin()
        Post("AjaxRequest.aspx?mode=savesetting", "LiveUserGroupKey", "grp-visitors", "AuthenticationUserName", "admin", "AuthenticationPassword", "admin-pass")
        Post("AjaxRequest.aspx?mode=savedepartment", "id", "0", "DepartmentName", "Sales", "searchablems2side__dx", "usr-olga", "searchablems2side__dx", "usr-oscar")
        Return Json("AjaxRequest.aspx?mode=depatmentlist")("Result")(0)("DepartmentID")
    End Function
End Class
