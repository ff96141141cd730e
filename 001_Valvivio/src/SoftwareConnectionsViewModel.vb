' Exposes a lazily built collection view over a new SoftwareConnectionsList, positioned on its
' first item, for binding.
Imports System.ComponentModel
Imports System.Windows.Data

Class SoftwareConnectionsViewModel
  Public Property Title As Object
  Public ReadOnly Property SoftwareConnectionsCVS As ICollectionView
    Get
      ' Built on the first read only, so later reads return the same view and its current
      ' position.
      If _softwareConnectionsCVS Is Nothing Then
        _softwareConnectionsCVS = New CollectionViewSource With {.Source = New SoftwareConnectionsList()}
        _softwareConnectionsCVS.View.MoveCurrentToFirst()
      End If
      Return _softwareConnectionsCVS.View
    End Get
  End Property
  Dim _softwareConnectionsCVS As CollectionViewSource

  Public Sub New()

  End Sub
End Class
