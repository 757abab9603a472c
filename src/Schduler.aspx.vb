Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports OM
Imports OM.Security
Imports LiveSupportEntity

''' <summary>
''' Deletes users of the configured live-user group who were created over a day ago, along with
''' their chat sessions, then writes "Done" or the collected error messages.
''' </summary>
Public Class Schduler
    Inherits LiveSupportWebPage

    Private Function GetSetting(ByVal name As String) As String
        Dim setting = LiveSupportRepository.GetSetting(name)
        Dim value = String.Empty
        If setting IsNot Nothing Then
            value = setting.Value
        End If
        Return value
    End Function

    ''' <summary>
    ''' Adds an HTML line break so that several messages can be joined into one response body.
    ''' </summary>
    Public Shared Function AppendError(ByVal err As String) As String
        Return err + "<br/>"
    End Function
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim errMessage As String = String.Empty
        Dim HaveErrors As Boolean
        Dim Username = GetSetting("AuthenticationUserName")
        Dim Password = GetSetting("AuthenticationPassword")
        Dim LiveUserGroupKey = GetSetting("LiveUserGroupKey")

        Dim validUser = OM.LSPro.ValidateUser(Username, Password)
        Dim IsAdmin As Boolean = False
        ' A Nothing result from ValidateUser is reported as a connection failure. A failed login,
        ' or an account that is neither admin nor manager, is reported as invalid authentication.
        If validUser IsNot Nothing Then
            If validUser.Status = OM.LoginStatus.Success Then
                IsAdmin = OM.LSPro.IsAdminUser(validUser.AccessToken)
                If IsAdmin = False Then
                    IsAdmin = OM.LSPro.IsManagerUser(validUser.AccessToken)
                End If
                If IsAdmin = True Then
                    HaveErrors = False
                End If
            End If
            If IsAdmin = False Then
                errMessage = AppendError("Invalid authentication user")
                HaveErrors = True
            End If
        Else
            errMessage = AppendError("Link server sql not connect")
            HaveErrors = True
        End If
        If HaveErrors = False And (validUser IsNot Nothing) Then
            Dim AllUsers As OM.User() = OM.LSPro.GetAllUsers(validUser.AccessToken)
            If AllUsers IsNot Nothing Then
                ' If the group is not found, LiveGroupName stays empty, and then only users with
                ' an empty group name are selected.
                Dim LiveGroup = OM.LSPro.GetGroup(validUser.AccessToken, LiveUserGroupKey)
                Dim LiveGroupName As String = String.Empty
                If LiveGroup IsNot Nothing Then
                    LiveGroupName = LiveGroup.GroupName
                End If
                ' The cutoff is exactly 24 hours before now. For example, a run at 10:00 removes
                ' group users created at or before 10:00 the previous day.
                Dim CreatedBefore As DateTime = DateAdd(DateInterval.Day, -1, Now)
                Dim ExpiredUsers = (From u As OM.User In AllUsers
                                Where u.GroupName = LiveGroupName And u.CreatedDate <= CreatedBefore).ToArray
                For Each u In ExpiredUsers
                    ' An error for one user is appended to the message and marks the run as
                    ' failed, and the loop still goes on to the next user.
                    Try
                        OM.LSPro.DeleteUser(validUser.AccessToken, u.UserKey)
                        Dim Sessions = LiveSupportRepository.GetChatSessionList(u.UserKey)
                        If Sessions IsNot Nothing Then
                            For Each s In Sessions
                                ' Each of the user's sessions updates its operator's counter with
                                ' False, the same call Service makes with False when a customer
                                ' logs out.
                                LiveSupportRepository.UpdateDepartmentUserChatSession(s.OperatorKey, False)
                            Next

                            If Sessions.Count > 0 Then
                                LiveSupportRepository.DeleteChatSession(u.UserKey)
                            End If
                        End If
                    Catch ex As Exception
                        errMessage &= AppendError(ex.Message)
                        HaveErrors = True
                    End Try
                Next
            End If
        End If
        ' Response.End stops the page after the plain-text result is written.
        Response.Write(If(HaveErrors, errMessage, "Done"))
        Response.End()

    End Sub
End Class
