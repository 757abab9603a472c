Imports System.Drawing
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Returns a PNG badge that shows whether any department operator is online, so another site can
''' embed it as an image.
''' </summary>
Public Class LiveSupport
    Inherits LiveSupportWebPage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ImageFile As String
        Dim bitMap As Bitmap
        Dim ms As MemoryStream

        ImageFile = "offline.png"
        ' The offline image is the default. CheckOnline returns False on any error, so a failure
        ' also shows the offline badge.
        If CheckOnline() = True Then
            ImageFile = "online.png"
        End If
        ms = New MemoryStream()
        ' The path is built from this page's folder, for example images/online.png. Page_Load has
        ' no Try, so a missing file throws here.
        bitMap = New Bitmap(Path.Combine(Server.MapPath("."), String.Format("images/{0}", ImageFile)))
        Response.ContentType = "image/png"
        ' The bitmap is encoded as PNG into a memory buffer, and the buffer is then copied to the
        ' response stream.
        bitMap.Save(ms, Imaging.ImageFormat.Png)
        ms.WriteTo(Response.OutputStream)
        bitMap.Dispose()
        ms.Dispose()
    End Sub
    ''' <summary>
    ''' Will verify if there's in some operator online
    ''' </summary>
    ''' <returns>True if any operator is online, otherwise return false</returns>
    Private Function CheckOnline() As Boolean
        ' Result stays False unless the loop below finds at least one department user in the
        ' online list, so an exception anywhere also yields False.
        Dim Result As Boolean = False
        Try
            Dim DefaultUserKey As String = String.Empty
            Dim DepartmentList = LiveSupportRepository.GetDepartmentList
            Dim Username = GetSetting("AuthenticationUserName")
            Dim Password = GetSetting("AuthenticationPassword")
            Dim SessionKey As String = String.Empty
            Dim CheckAuthentication As Boolean = True
            Dim IsAdmin As Boolean = False
            ' The stored authentication account's token is used only if that account is an admin
            ' or a manager. Otherwise SessionKey stays empty and GetOnlineUsers is called with an
            ' empty key.
            Dim validUser = OM.LSPro.ValidateUser(Username, Password)
            If (validUser IsNot Nothing) AndAlso (validUser.Status = OM.LoginStatus.Success) Then
                IsAdmin = OM.LSPro.IsAdminUser(validUser.AccessToken)
                If IsAdmin = False Then
                    IsAdmin = OM.LSPro.IsManagerUser(validUser.AccessToken)
                End If
                If IsAdmin = True Then
                    SessionKey = validUser.AccessToken
                    CheckAuthentication = False
                End If
            End If
            Dim OnlineUsers = GetOnlineUsers(SessionKey)
            Dim OperatorKey As String = String.Empty
            Dim OnlineCount As Integer
            Dim LiveOperator As OMUser
            ' Every user of every department is checked against the online list. A user in two
            ' departments is counted twice, but only whether OnlineCount ends above zero matters.
            For Each Dept In DepartmentList
                For Each DeptUser In Dept.DepartmentUsers
                    OperatorKey = DeptUser.UserKey
                    LiveOperator = (From u In OnlineUsers
                    Where (IIf(u.UserKey Is Nothing, "", u.UserKey) = OperatorKey)).FirstOrDefault()
                    If LiveOperator IsNot Nothing Then
                        OnlineCount = OnlineCount + 1
                    Else
                        If String.IsNullOrEmpty(DefaultUserKey) Then DefaultUserKey = DeptUser.UserKey
                    End If
                Next
            Next
            If OnlineCount > 0 Then Result = True
        Catch ex As Exception
            ModCommon.WriteLog(String.Format("*** Error on CheckOnline: {0}", ex.Message))
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Allow to retrieve the requested setting value from database
    ''' </summary>
    ''' <param name="name">The setting name</param>
    ''' <returns>The setting value</returns>
    Private Function GetSetting(ByVal name As String) As String
        ' A missing setting gives an empty string, not Nothing, so callers can pass the value
        ' straight to ValidateUser.
        Dim setting = LiveSupportRepository.GetSetting(name)
        Dim value = String.Empty
        If setting IsNot Nothing Then
            value = setting.Value
        End If
        Return value
    End Function
    ''' <summary>
    ''' Allow to retrieve all online users
    ''' </summary>
    ''' <param name="sessionKey">The session key to do the logged in process</param>
    ''' <returns>Online users list</returns>
    Private Function GetOnlineUsers(ByVal sessionKey As String) As List(Of OMUser)
        Dim LiveUsers As List(Of OMUser) = New List(Of OMUser)
        Try
            Dim list = OM.LSPro.GetOnlineUsers(sessionKey)
            ' Only UserKey is copied from each online entry. On any error the empty list from
            ' above is returned, which makes CheckOnline report offline.
            LiveUsers = (From u In list
            Select New OMUser With {
                .UserKey = u.UserKey
            }).ToList()
        Catch ex As Exception
            ModCommon.WriteLog(String.Format("*** Error on GetOnlineUsers: {0}", ex.Message))
        End Try
        Return LiveUsers
    End Function
End Class
