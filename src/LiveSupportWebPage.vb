Imports LiveSupportEntity

''' <summary>
''' Base page exposing a repository. ASP.NET builds pages through the parameterless constructor,
''' which supplies the default repository, while the other constructor accepts any
''' ILiveSupportRepository.
''' </summary>
Public Class LiveSupportWebPage
    Inherits System.Web.UI.Page


    Public ReadOnly Property LiveSupportRepository As ILiveSupportRepository
        Get
            Return _liveSupportRepository
        End Get
    End Property

    Private _liveSupportRepository As ILiveSupportRepository

    Public Sub New(ByVal liveSupportRepository As ILiveSupportRepository)
        _liveSupportRepository = liveSupportRepository
    End Sub

    Public Sub New()
        Me.New(New LiveSupportRepository())
    End Sub

End Class
