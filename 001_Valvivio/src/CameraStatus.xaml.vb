' Code-behind for a camera status icon whose DataContext is expected to be a Camera. The
' constructor sets the icon from the configured default device images. A routed-event handler and
' a double click on the root element both pass the camera to DisplayCamera. DisplayCamera selects
' a display helper based on the manufacturer type of the camera's parent device.
Imports System.Windows.Input
Imports Valvivio.Enums

Partial Public Class CameraStatus

    Public Sub New()


        InitializeComponent()

        ' Sets the default image for the control
        Dim defaultImage = ApplicationSettings.DefaultDeviceImages.First(Function(dt) dt.Type = DeviceType.Camera)
        ListenToDefaultImage(defaultImage)

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub ShowCameraVideo(sender As System.Object, e As System.Windows.RoutedEventArgs)
        DisplayCamera(TryCast(Me.DataContext, Camera))
    End Sub

    ''' <summary>
    ''' Open the camera view when the device icon is double clicked
    ''' </summary>
    Private Sub RootElement_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles RootElement.MouseLeftButtonDown
        ' ClickCount of 2 means a double click; single clicks fall through and do nothing here.
        If e.ClickCount = 2 Then
            DisplayCamera(TryCast(Me.DataContext, Camera))
        End If
    End Sub

    Private Sub DisplayCamera(showCamera As Camera)
        ' TryCast yields Nothing when the DataContext is missing or is not a Camera, so nothing
        ' opens.
        If showCamera Is Nothing Then Return

        ' Manufacturer types not listed here fall through the Select, so no view opens for them.
        Select Case showCamera.Parent.Type
            Case VideoDeviceManufacturerEnum.Avigilon
                DisplayDVRHelper.ShowAvigilonDVR(showCamera.Parent, showCamera.Number)
            Case VideoDeviceManufacturerEnum.exacq
                DisplayDVRHelper.ShowExacqDVR(showCamera.Parent, showCamera.Number)
            Case VideoDeviceManufacturerEnum.Milestone
                DisplayDVRHelper.ShowMilestone(showCamera.Parent, showCamera.Number, Nothing)
            ' All four OpenEye variants share one helper.
            Case VideoDeviceManufacturerEnum.OpenEye, VideoDeviceManufacturerEnum.OpenEyeRecorder, VideoDeviceManufacturerEnum.OpenEyeCloud, VideoDeviceManufacturerEnum.OpenEyeNVR
                DisplayDVRHelper.ShowOpenEye(showCamera.Parent, showCamera.Number, Nothing)
            Case VideoDeviceManufacturerEnum.i3International
                DisplayDVRHelper.Showi3InternationalDVR(showCamera.Parent, showCamera.Number)
            Case VideoDeviceManufacturerEnum.ONSSI
                DisplayDVRHelper.ShowONSSIDVR(showCamera.Parent, showCamera.Number)
            Case VideoDeviceManufacturerEnum.Valvivio_Spec
                DisplayDVRHelper.ShowValvivioSpecDVR(showCamera.Parent, showCamera.Number)
            Case VideoDeviceManufacturerEnum.Salient
                DisplayDVRHelper.ShowSalientDVR(showCamera.Parent, showCamera.Number)
            Case VideoDeviceManufacturerEnum.Hikvision
                DisplayDVRHelper.ShowHikvisionDVR(showCamera.Parent, showCamera.Number)

        End Select
    End Sub

    ''' <summary>
    ''' Overridden with an empty body, so property changes reach no handling in this control.
    ''' </summary>
    Protected Overrides Sub PropertyHasChanged(sender As System.Object, e As System.ComponentModel.PropertyChangedEventArgs)

    End Sub

End Class
