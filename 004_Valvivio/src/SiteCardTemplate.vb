''' <summary>
''' Wraps a card template row owned by a Site, either an existing row or a newly created one. A new
''' row gets the site's ID, a 3.375 by 2.125 size, and a name built from the site name and its Maps
''' count plus one, so a site with 2 maps gets "# 3".
''' </summary>
Public Class SiteCardTemplate
  Inherits Template

  Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
    MyBase.New(row, parent)
  End Sub

  Protected Friend Sub New(ByVal parent As Site)
    MyBase.New(DAL.Template.Create, parent)
    _row.Item("Site_ID") = parent.ID
    Name = String.Format("{0} - {1} # {2}", parent.Name, Utils.GetResource("CardTemplate"), parent.Maps.Count + 1)
    Height = 2.125
    Width = 3.375
  End Sub
End Class
