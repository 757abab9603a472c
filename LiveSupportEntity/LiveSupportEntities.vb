''' <summary>
''' Entity Framework context over the connection string named LiveSupportEntities, exposing four
''' sets. Proxy creation is off, so loaded entities are plain objects that never lazy-load their
''' related rows.
''' </summary>
Public Class LiveSupportEntities
    Inherits DbContext

    Public Sub New()
        MyBase.New("name=LiveSupportEntities")
        Configuration.ProxyCreationEnabled = False
    End Sub

    Public Property Settings As DbSet(Of Setting)
    Public Property Departments As DbSet(Of Department)
    Public Property DepartmentUsers As DbSet(Of DepartmentUser)
    Public Property ChatSessions As DbSet(Of ChatSessions)
End Class
