Imports Valvivio.Enums
Imports Valvivio.DAL
'This class is based on the DbCache in ValvivioShell with an enum as the key rather than a Guid.ID. For that reason the class is not derived from DbCache but from HelperClasses.MTObservableCollection(Of DeviceStatusImage).

Public Class DeviceStatusImageList
  Inherits Valvivio.HelperClasses.MTObservableCollection(Of DeviceStatusImage)

  Protected Friend Sub New()
    ' Loads the current rows and then listens for new ones, so rows added later also appear here.
    MyBase.New(Valvivio.DAL.DeviceStatusImage.GetDeviceStatusImages)
    AddHandler Valvivio.DAL.DeviceStatusImage.RowChanged, AddressOf DeviceStatusImageChanged
  End Sub

  'If caller didn't modify the collection then set each image directly and the image property will save the photo
  Default Public Overloads Property Item(ByVal status As DeviceStatusImages) As DeviceStatusImage
    Get
      ' If a status has several entries, the first one wins. A missing status throws.
      Dim dsiList As IList(Of DeviceStatusImage) = (From dsi In Me.Items Where dsi.Status = status).ToList
      If dsiList.Count = 0 Then Throw New ArgumentOutOfRangeException
      Return dsiList(0)
    End Get
    Set(ByVal value As DeviceStatusImage)
      Dim found As Boolean = False
      For i As Integer = 0 To Items.Count - 1
        If Items.Item(i).Status = status Then
          ' Replaces only the first match. It never adds an entry for a new status.
          MyBase.SetItem(i, value)
          found = True
          Exit For
        End If
      Next
      If Not found Then Throw New ArgumentOutOfRangeException
    End Set
  End Property

  Public Sub Refresh()
    ' Reloads the data before each image refreshes from it.
    Valvivio.DAL.DeviceStatusImage.Populate()
    For Each dsi As DeviceStatusImage In Me.Items
      dsi.Refresh()
    Next
  End Sub
  'Whenever a row is added, an entry for it is added here.
  Private Sub DeviceStatusImageChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
    ' Only added rows create entries. Changed or deleted rows leave the collection as it is.
    If e.Action = DataRowAction.Add Then
      Me.Add(New DeviceStatusImage(e.Row))
    End If
  End Sub
End Class
