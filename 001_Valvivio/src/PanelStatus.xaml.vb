' Panel status view that, once built, listens to the default device image configured for panels.
Partial Public Class PanelStatus

    Public Sub New()
        InitializeComponent()

        ListenToDefaultImage(ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = Enums.DeviceType.Panel))
    End Sub

    Protected Overrides Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)


    End Sub


End Class
