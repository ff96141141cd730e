Partial Public Class PanelStatus

    Public Sub New()
        InitializeComponent()

        ' First throws if the settings hold no Panel default image.
        AddHandler ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = Enums.DeviceType.Panel).PropertyChanged, AddressOf DefaultImageHasChanged
    End Sub

    Protected Overrides Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)


    End Sub


End Class
