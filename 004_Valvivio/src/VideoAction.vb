''' <summary>
''' An action that shows the video of the event to the operator when the event comes in during or
''' outside its time zone.
''' </summary>
Public Class VideoAction
    Inherits EventAction

    ''' <summary>
    ''' Each notifying setter and RaisePropertyChangedEvents raise these shared argument objects, so
    ''' no new event args are built per change.
    ''' </summary>
    Protected Shared ReadOnly VideoDeviceEventArgs As New System.ComponentModel.PropertyChangedEventArgs("VideoDevice")
    Protected Shared ReadOnly CameraEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Camera")
    Protected Shared ReadOnly DuringTimeZoneEventArgs As New System.ComponentModel.PropertyChangedEventArgs("DuringTimeZone")

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
    End Sub

    ''' <summary>
    ''' A new action gets a fresh row from DAL.VideoAction.Create, and DuringTimeZone starts as True
    ''' rather than DBNull.
    ''' </summary>
    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.VideoAction.Create(), parentTransactionSettings)
        _row("DuringTimeZone") = True
    End Sub

    ''' <summary>
    ''' The recorder of the setting's site whose video is shown; Nothing while none is chosen.
    ''' </summary>
    Public Property VideoDevice() As VideoDevice
        Get
            ' A DBNull ID means no recorder is chosen. The lookup goes through the parent setting
            ' to that setting's parent, so Parent must be a TransactionSettings whose Parent is a
            ' Site, or the DirectCast throws.
            If IsDBNull(_row("VideoDevice_ID")) Then Return Nothing
            ' An ID that matches none of the site's devices also reads as Nothing, through
            ' FirstOrDefault.
            Return DirectCast(DirectCast(Parent, TransactionSettings).Parent, Site).VideoDevices.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("VideoDevice_ID")))
        End Get
        Set(ByVal value As VideoDevice)
            ' The getter is read before the row changes, so the history records the previous
            ' VideoDevice object rather than its ID.
            _propertyHistory.Add("VideoDevice", VideoDevice, Me, False, "", True, Nothing)
            _row("VideoDevice_ID") = If(value Is Nothing, CObj(DBNull.Value), value.ID)
            OnPropertyChanged(VideoDeviceEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The recorder's camera whose video is shown; Nothing while none is chosen.
    ''' </summary>
    Public Property Camera() As Camera
        Get
            ' The camera is looked up only among the current device's cameras. Without a device,
            ' or when the stored device is not found at the site, Camera reads Nothing even when
            ' Camera_ID is set. Setting VideoDevice leaves Camera_ID as it was.
            If IsDBNull(_row("Camera_ID")) OrElse VideoDevice Is Nothing Then Return Nothing
            Return VideoDevice.Cameras.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Camera_ID")))
        End Get
        Set(ByVal value As Camera)
            _propertyHistory.Add("Camera", Camera, Me, False, "", True, Nothing)
            _row("Camera_ID") = If(value Is Nothing, CObj(DBNull.Value), value.ID)
            OnPropertyChanged(CameraEventArgs)
        End Set
    End Property

    Public Property DuringTimeZone() As Boolean
        Get
            ' A DBNull value reads as False, even though the constructor for new actions stores
            ' True.
            Return Not IsDBNull(_row("DuringTimeZone")) AndAlso CBool(_row("DuringTimeZone"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("DuringTimeZone", DuringTimeZone, Me, False, "", True, Nothing)
            _row("DuringTimeZone") = value
            OnPropertyChanged(DuringTimeZoneEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The base notifications are raised first, then all three of this class's, so bindings reread
    ''' every value.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(VideoDeviceEventArgs)
        OnPropertyChanged(CameraEventArgs)
        OnPropertyChanged(DuringTimeZoneEventArgs)
    End Sub

    ''' <summary>
    ''' The link row joins the setting's ID with this action's ID. Find returns an existing link,
    ''' CreateLinkRow makes a new one, and SaveLinkRow writes whichever LinkRow holds.
    ''' </summary>
    Protected Overrides Function FindLinkRow(ByVal transactionSettingsID As Guid) As DataRow
        Return DAL.JoinTransactionSettingsVideoActions.Find(transactionSettingsID, ID)
    End Function

    Protected Overrides Function CreateLinkRow(ByVal transactionSettingsID As Guid) As DataRow
        Return DAL.JoinTransactionSettingsVideoActions.Create(transactionSettingsID, ID)
    End Function

    Protected Overrides Sub SaveLinkRow(ByVal transaction As Common.DbTransaction)
        DAL.JoinTransactionSettingsVideoActions.Save(LinkRow, transaction)
    End Sub

    ''' <summary>
    ''' Only the action's own row is written here; the link to the setting is written separately
    ''' through SaveLinkRow.
    ''' </summary>
    Friend Overrides Sub Save(ByVal transaction As Common.DbTransaction)
        DAL.VideoAction.Save(_row, transaction)
    End Sub

End Class
