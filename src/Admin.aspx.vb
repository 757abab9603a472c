Imports OM

Public Class Admin
    Inherits LiveSupportWebPage

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every load, so an error message shows only for the request that produced it.
        lblError.Text = ""
        Username.Focus()
    End Sub

#Region " User Function "

    ''' <summary>
    ''' A login is accepted only when the user checks out as an admin or, failing that, a manager;
    ''' any other successful login gets the same message as a wrong password.
    ''' </summary>
    Private Sub Login()

        Dim user As OMLogin = LSPro.ValidateUser(Username.Text, Password.Text)
        Dim isvalid As Boolean = False

        If user IsNot Nothing Then

            If user.Status = LoginStatus.Success Then

                isvalid = LSPro.IsAdminUser(user.AccessToken)

                If Not isvalid Then
                    isvalid = LSPro.IsManagerUser(user.AccessToken)
                End If

                If isvalid Then
                    ' The user key and access token stored here are read back by the AJAX handler,
                    ' which treats an empty user key as an expired session.
                    Session("LiveSupportUserKey") = user.UserKey
                    Session("LiveSupportSessionKey") = user.AccessToken
                    Session("LiveSupportDisplayName") = user.DisplayName
                    Response.Redirect("Setting.aspx")
                End If

            End If

            If Not isvalid Then
                lblError.Text = "Invalid Login"
            End If

        Else
            ' A Nothing result from ValidateUser is reported as the link server being unreachable
            ' rather than as bad credentials.
            lblError.Text = "Link server not connected"
        End If

    End Sub

#End Region

    Private Sub Submit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Submit.Click
        If Page.IsValid Then
            Login()
        End If
    End Sub

End Class
