Imports Valvivio.HelperClasses

''' <summary>
''' The video devices (recorders) of a site. Each device saves itself; the list follows the
''' database on Refresh and drops a new device whose changes are rejected.
''' </summary>
Public Class VideoDeviceList
    Inherits MTObservableCollection(Of VideoDevice)

    Private ReadOnly _site As Site

    Protected Friend Sub New(ByVal parent As Site)
        MyBase.New(DAL.VideoDevice.GetVideoDevices(parent).ToList)
        _site = parent
        For Each item As VideoDevice In Items
            AddHandler item.VideoDeviceRejectedEvent, AddressOf VideoDeviceRejected
        Next
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As VideoDevice)
        MyBase.InsertItem(index, item)
        AddHandler item.VideoDeviceRejectedEvent, AddressOf VideoDeviceRejected
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        RemoveHandler Items(index).VideoDeviceRejectedEvent, AddressOf VideoDeviceRejected
        MyBase.RemoveItem(index)
    End Sub

    ''' <summary>
    ''' Reloads the site's video devices: devices gone from the database leave the list unless
    ''' modified here, new ones join it, and every device reloads its cameras.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim modifiedIDs As List(Of Guid) = (From d In Items Where d.WasModified Select d.ID).ToList
        DAL.JoinSiteVideoDevices.Populate(_site.ID, keepChanges, modifiedIDs.Count > 0)
        DAL.VideoDevice.Populate(_site.ID, keepChanges, modifiedIDs)

        Dim deviceIDs As List(Of Guid) = DAL.Common.ds.Tables("SiteVideoDevices").AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Site_ID"), _site.ID)).Select(Function(r) CType(r("VideoDevice_ID"), Guid)).ToList
        For Each item As VideoDevice In Items.ToList
            If Not modifiedIDs.Contains(item.ID) AndAlso Not deviceIDs.Contains(item.ID) Then Remove(item)
        Next
        For Each id As Guid In deviceIDs
            If Items.Any(Function(d) d.ID.Equals(id)) Then Continue For
            Dim row As DataRow = DAL.VideoDevice.Find(id)
            If row IsNot Nothing AndAlso row.RowState <> DataRowState.Deleted Then Add(New VideoDevice(row, _site))
        Next
        For Each item As VideoDevice In Items.ToList
            item.RefreshChildren(keepChanges)
        Next
    End Sub

    ''' <summary>
    ''' Marks every device with its cameras deleted, for the save of the deleted site.
    ''' </summary>
    Friend Sub Delete()
        For Each item As VideoDevice In Items.ToList
            item.Delete(False)
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each item As VideoDevice In Items.ToList
            item.AcceptChanges()
        Next
    End Sub

    Public Sub RejectChanges()
        For Each item As VideoDevice In Items.ToList
            item.RejectChanges()
        Next
    End Sub

    Private Sub VideoDeviceRejected(ByVal sender As VideoDevice)
        Remove(sender)
    End Sub

End Class
