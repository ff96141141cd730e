''' <summary>
''' A site's map: a template whose layout places the site's devices on a picture.
''' </summary>
Public Class Map
    Inherits Template

    Protected Friend Sub New(ByVal row As DataRow, ByVal site As Site)
        MyBase.New(row, site)
    End Sub

    ''' <summary>
    ''' A new map of the site, named after it and numbered after its other maps.
    ''' </summary>
    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(DAL.Template.Create(), site)
        _row("Site_ID") = site.ID
        Name = String.Format("{0} - {1} # {2}", site.Name, Utils.GetResource("Map"), site.Maps.Count + 1)
    End Sub

    Public ReadOnly Property Site() As Site
        Get
            Return TryCast(Parent, Site)
        End Get
    End Property

End Class
