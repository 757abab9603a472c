' Stand-in for the messaging server: the types of its API that LiveSupport uses.

Public Interface IPluginIntialize
    Sub Initialize()
End Interface

Public Enum LoginStatus
    Success = 0
    OK = 0
    InvalidUser = 1
End Enum

Public Enum Gender
    None = 0
End Enum

Public Class OMLogin
    Public Property Status As LoginStatus
    Public Property AccessToken As String
    Public Property UserKey As String
    Public Property DisplayName As String
End Class

Public Class User
    Public Property UserKey As String
    Public Property UserName As String
    Public Property Password As String
    Public Property Email As String
    Public Property DisplayName As String
    Public Property Gender As Gender
    Public Property GroupName As String
    Public Property Phone As String
    Public Property CreatedDate As Date
End Class

Public Class Group
    Public Property GroupKey As String
    Public Property GroupName As String
End Class

Namespace Commands
    Public Enum LS_MODE As UShort
        Chat = 0
        ChangeStatus = 11
        Buzz = 15
        NoOperation = 16
    End Enum
End Namespace
