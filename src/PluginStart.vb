Imports System.IO
Imports System.Web
Imports System.Data.Entity
Imports LiveSupportEntity

Public Class PluginStart
    Implements OM.IPluginIntialize

    ''' <summary>
    ''' Ensures that the plugin's App_Data directory exists
    ''' </summary>
    Private Sub CheckAppDataDirectory()
        Try
            ' Creates App_Data under the site's LiveSupport folder when it is missing. Any
            ' exception, such as having no current HTTP context, is caught and ignored.
            Dim AppDataPath = Path.Combine(Web.HttpContext.Current.Server.MapPath("~/LiveSupport"), "App_Data")
            If Not My.Computer.FileSystem.DirectoryExists(AppDataPath) Then
                My.Computer.FileSystem.CreateDirectory(AppDataPath)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub Initialize() Implements OM.IPluginIntialize.Initialize
        CheckAppDataDirectory()
        ' Registers the Entity Framework initializer, so the LiveSupportEntities database is
        ' created on first use if it does not exist, and an existing one is left as is.
        Database.SetInitializer(New CreateDatabaseIfNotExists(Of LiveSupportEntities)())
    End Sub

End Class
