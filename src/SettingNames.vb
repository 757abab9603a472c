Public Class SettingNames
    Public Const LiveUserGroupKey = "LiveUserGroupKey"
    '***** chat widget authentication using for os *****'
    Public Const AuthenticationUserName = "AuthenticationUserName"
    Public Const AuthenticationPassword = "AuthenticationPassword"
End Class
