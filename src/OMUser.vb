''' <summary>
''' Holds only a user key, which the default page uses to match online users against department
''' members.
''' </summary>
Public Class OMUser
    Public Property UserKey As String
End Class
