''' <summary>
''' Record pairing a customer key with an operator key in one department, plus a date.
''' </summary>
Public Class ChatSessions
    Public Property ChatSessionsID As Integer
    Public Property CustomerKey As String
    Public Property OperatorKey As String
    Public Property DepartmentID As Integer
    Public Property LastMessage As Date
End Class
