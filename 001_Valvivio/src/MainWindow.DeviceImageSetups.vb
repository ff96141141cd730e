' Lazily builds three image setup pages: default device images, device status images and
' per-device images. Each getter constructs its page on first read and returns the cached one
' afterwards. The two WithEvents fields let Handles clauses attach to those pages.
Partial Class MainWindow

#Region " Image Setup"
    Private WithEvents _defaultDeviceImagesSetup As DefaultDeviceImagesSetup
    Private ReadOnly Property defaultDeviceImagesSetup As DefaultDeviceImagesSetup
        Get
            If _defaultDeviceImagesSetup Is Nothing Then
                _defaultDeviceImagesSetup = New DefaultDeviceImagesSetup
            End If
            Return _defaultDeviceImagesSetup
        End Get
    End Property

    ''' <summary>
    ''' WithEvents backing field for the device status images page. It is assigned once, inside the
    ''' getter below.
    ''' </summary>
    Private WithEvents _deviceStatusImagesSetup As DeviceStatusImagesSetup
    Private ReadOnly Property deviceStatusImagesSetup As DeviceStatusImagesSetup
        Get
            If _deviceStatusImagesSetup Is Nothing Then
                _deviceStatusImagesSetup = New DeviceStatusImagesSetup
            End If
            Return _deviceStatusImagesSetup
        End Get
    End Property

    ''' <summary>
    ''' Built on first read like the others. Its backing field is not declared WithEvents in this
    ''' file.
    ''' </summary>
    Private ReadOnly Property deviceImageSetup As DeviceImageSetup
        Get
            If _deviceImageSetup Is Nothing Then
                _deviceImageSetup = New DeviceImageSetup
            End If
            Return _deviceImageSetup
        End Get
    End Property
#End Region
End Class
