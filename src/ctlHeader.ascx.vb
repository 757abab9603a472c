''' <summary>
''' Sets the header to the shared company name followed by " - Live Support", or to plain "Live
''' Support" while no company name has been stored.
''' </summary>
Public Class ctlHeader
    Inherits System.Web.UI.UserControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        SetHeader()
    End Sub

    Private Sub SetHeader()
        If String.IsNullOrEmpty(COMPANYNAME) Then
            litHeader.Text = "Live Support"
        Else
            litHeader.Text = String.Format("{0} - Live Support", COMPANYNAME)
        End If
    End Sub
End Class
