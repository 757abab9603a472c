Imports OM
Imports OM.Commands
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class Logout
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Abandoning the session drops the LiveSupportUserKey that the settings page checks, so
        ' that page sends the browser back to Admin.aspx.
        Session.Abandon()
        Response.Redirect("Admin.aspx")
    End Sub

End Class
