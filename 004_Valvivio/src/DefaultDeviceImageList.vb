''' <summary>
''' The default images of the device types (ApplicationSettings.DefaultDeviceImages), one for each
''' type with a row; rows the data layer adds join the list.
''' </summary>
Public Class DefaultDeviceImageList
    Inherits Valvivio.HelperClasses.MTObservableCollection(Of DefaultDeviceImage)

    Protected Friend Sub New()
        MyBase.New(Valvivio.DAL.DefaultDeviceImage.GetDefaultDeviceImages.ToList)
        AddHandler Valvivio.DAL.DefaultDeviceImage.RowChanged, AddressOf DefaultDeviceImageChanged
    End Sub

    ''' <summary>
    ''' Reloads the rows, then each image.
    ''' </summary>
    Public Sub Refresh()
        Valvivio.DAL.DefaultDeviceImage.Populate()
        For Each item As DefaultDeviceImage In Items
            item.Refresh()
        Next
    End Sub

    Private Sub DefaultDeviceImageChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso Not Items.Any(Function(x) Object.Equals(x.ID, e.Row("ID"))) Then
            Add(New DefaultDeviceImage(e.Row))
        End If
    End Sub

End Class
