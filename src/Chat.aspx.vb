Imports LiveSupportEntity

Public Class Chat
    Inherits LiveSupportWebPage

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The q parameter fills in the question only on the first load, so text the visitor edited
        ' survives a postback.
        If Not Page.IsPostBack Then
            Question.Value = Request("q")
        End If


        Dim DepartmentName As String = Request.Params("DepartmentName")

        Dim userkey As String = Request.Params("UserKey")
        Dim encKey As String = Request.Params("SessionKey")
        Dim DisplayName As String = Request.Params("DisplayName")

        ' The visitor is sent back only when both the user key and the session key are missing;
        ' either one alone lets the page continue.
        If String.IsNullOrEmpty(userkey) And String.IsNullOrEmpty(encKey) Then
            Response.Redirect("Default.aspx")
            Return
        End If

        Dim sbScript As New System.Text.StringBuilder
        Dim ErrText As String = String.Empty
        Dim departmentList As List(Of LiveSupportEntity.Department) = LiveSupportRepository.GetDepartmentList()

        If String.IsNullOrEmpty(ErrText) Then
            sbScript.AppendFormat("<script>")
            ' Each value is JavaScript-string-encoded because it sits inside a double-quoted
            ' literal in the emitted script.
            sbScript.AppendFormat("_LSCHAT.UserKey=""{0}"";_LSCHAT.DisplayName=""{1}"";_LSCHAT.EncKey=""{2}"";_LSCHAT.init();", HttpUtility.JavaScriptStringEncode(userkey), HttpUtility.JavaScriptStringEncode(DisplayName), HttpUtility.JavaScriptStringEncode(encKey))
            For Each department As LiveSupportEntity.Department In departmentList
                ' Only the department whose name equals the requested one exactly, with case
                ' counting, is used, and Exit For stops after it.
                If Not department.DepartmentName.Equals(DepartmentName) Then
                    Continue For
                End If

                ' Support users are added least busy first, with DepartmentUserID breaking ties;
                ' users with IDs 5, 9 and 7 holding 2, 0 and 0 sessions are added as 7, 9, 5.
                For Each departmentUser As LiveSupportEntity.DepartmentUser In department.DepartmentUsers.OrderBy(Function(du) du.ChatSessions).ThenBy(Function(du) du.DepartmentUserID)
                    sbScript.AppendFormat("_LSCHAT.addSupportUser(""{0}"",""{1}"");", HttpUtility.JavaScriptStringEncode(departmentUser.UserKey), department.DepartmentID)
                Next
                Exit For
            Next
            sbScript.AppendFormat("</script>")

            litScript.Text = sbScript.ToString()
        End If
    End Sub

End Class
