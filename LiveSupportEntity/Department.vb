''' <summary>
''' Department with its name and audit keys and date. Its user rows start as an empty list when the
''' object is created.
''' </summary>
Public Class Department
    Public Property DepartmentID As Integer
    Public Property DepartmentName As String
    Public Property CreatedUserKey As String
    Public Property LastUpdatedUserKey As String
    Public Property LastUpdatedDate As Date
    Public Property DepartmentUsers As ICollection(Of DepartmentUser) = New List(Of DepartmentUser)
End Class
