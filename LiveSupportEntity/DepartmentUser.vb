''' <summary>
''' Links one user key and display name to a department, with audit fields. ChatSessions is a count,
''' not a collection, and the repository raises or lowers it per operator.
''' </summary>
Public Class DepartmentUser
    Public Property DepartmentUserID As Integer
    Public Property DepartmentID As Integer
    Public Property UserKey As String
    Public Property DisplayName As String
    ''' <summary>The operator's number of open chats</summary>
    Public Property ChatSessions As Integer
    Public Property CreatedUserKey As String
    Public Property LastUpdatedUserKey As String
    Public Property LastUpdatedDate As Date
End Class
