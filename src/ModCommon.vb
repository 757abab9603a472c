Imports System.IO
Imports System.Web

''' <summary>
''' Module members are shared across the whole application, so COMPANYNAME holds one value for all
''' requests and users.
''' </summary>
Module ModCommon
    Public Const LiveSupportUserNameKey = "LiveSupportUserKey"
    Public Const LiveSupportKey = "LiveSupportSessionKey"
    Public Const LiveSupportDisplayNameKey = "LiveSupportDisplayName"
    Public COMPANYNAME As String

    ''' <summary>
    ''' Example: "a b\/c" becomes "a+b/c".
    ''' </summary>
    Public Function ReplaceKey(ByVal key As String) As String
        Return key.Replace(" ", "+").Replace("\/", "/")
    End Function

    Public Sub WriteLog(message As String)
        ' Needs a current HTTP request, since the folder path comes from HttpContext.Current.
        My.Computer.FileSystem.WriteAllText(Path.Combine(HttpContext.Current.Server.MapPath("."), "livesupportlog.txt"), String.Format("{0}: {1}{2}", Now, message, vbCrLf), True)
    End Sub
End Module
