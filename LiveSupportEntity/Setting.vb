''' <summary>
''' Named string value with its key and audit fields, kept in the context's Settings set.
''' </summary>
Public Class Setting
    Public Property SettingID As Integer
    Public Property Name As String
    Public Property Value As String
    Public Property CreatedUserKey As String
    Public Property LastUpdatedUserKey As String
    Public Property LastUpdatedDate As Date
End Class
