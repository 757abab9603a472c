Imports System.Web
Imports System.Web.UI
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class Setting_
    Inherits LiveSupportWebPage

    Private _UserKey As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A request without LiveSupportUserKey in the session is redirected to the admin page, and
        ' no script is built.
        _UserKey = CStr(Session("LiveSupportUserKey"))
        If String.IsNullOrEmpty(_UserKey) Then
            Response.Redirect("Admin.aspx")
            Return
        End If
        LoadScript()
    End Sub

    ''' <summary>
    ''' Builds the embed script for the current host and shows it
    ''' </summary>
    Private Sub LoadScript()
        Dim matches As MatchCollection
        Dim urlRegex As Regex
        Dim currentUrl As String = Request.Url.ToString()
        Dim domain As String = String.Empty
        Dim port As String = Request.ServerVariables("SERVER_PORT")
        urlRegex = New Regex("(?<Protocol>\w+):\/\/(?<Domain>[\w.]+\/?)\S*(?x)        # URL", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace)
        matches = urlRegex.Matches(currentUrl)
        Dim scriptUrl As String
        ' If there are several matches the last one wins, and if there are none the domain stays
        ' empty.
        For Each m As Match In matches
            domain = m.Groups("Domain").Value.TrimEnd("/"c)
        Next
        scriptUrl = String.Format("{0}://{1}:{2}/LiveSupport", Request.Url.Scheme, domain, port)
        SupportScript.Value = GetScript(scriptUrl)
    End Sub

    ''' <summary>
    ''' Creates the HTML snippet that embeds the live support badge
    ''' </summary>
    ''' <param name="url">The base url of the live support plugin</param>
    ''' <returns>The HTML snippet</returns>
    Private Function GetScript(ByVal url As String) As String
        Dim sb As New StringBuilder()
        With sb
            ' The snippet loads the client script, sets om_url for it, and shows the
            ' LiveSupport.aspx badge, which hides itself if the image fails to load and opens the
            ' chat when clicked.
            .AppendFormat("<script src='{0}/Scripts/om.livesupport.js' type='text/javascript'></script>", url).Append(vbCrLf)
            .Append("<script type='text/javascript'>").Append(vbCrLf)
            .AppendFormat("var om_url = '{0}';", url).Append(vbCrLf)
            .Append("</script>").Append(vbCrLf)
            .AppendFormat("<img src='{0}/LiveSupport.aspx' alt='LiveSupport' onerror='this.style.display=""none""' onclick='javascript:omlivesupport.open(document.location);' style='cursor:pointer;' />", url).Append(vbCrLf)
        End With
        Return sb.ToString()
    End Function
End Class
