Imports System.Threading

Namespace Model
''' <summary>
''' The sites of the signed-in user, as the import page lists them (Model.SiteList.Sites); the
''' user's own lists are ValvivioPrincipal.Sites and EnrolledSites.
''' </summary>
Public NotInheritable Class SiteList

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The sites the signed-in user works in.
    ''' </summary>
    Public Shared ReadOnly Property Sites As WorkingSiteList
        Get
            Return DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
        End Get
    End Property

End Class
End Namespace
