Imports System.Globalization

''' <summary>
''' Opens a recorder's video for the menu (MainWindow), the camera status and the response
''' instruction window: one method per recorder make, each given the recorder, the camera's channel
''' number and the time to play from (Date.MinValue, or Nothing, for live video). The makes' own
''' viewers are outside programs that are not part of the client; each request is written to the
''' log, as VideoDevice.Show does.
''' </summary>
Public Module DisplayDVRHelper

    Public Sub ShowAvigilonDVR(ByVal device As VideoDevice, Optional ByVal channel As Integer = 1, Optional ByVal startTime As Date = Nothing)
        ShowVideo(device, channel, startTime)
    End Sub

    Public Sub ShowExacqDVR(ByVal device As VideoDevice, Optional ByVal channel As Integer = 1, Optional ByVal startTime As Date = Nothing)
        ShowVideo(device, channel, startTime)
    End Sub

    Public Sub ShowMilestone(ByVal device As VideoDevice, Optional ByVal channel As Integer = 1, Optional ByVal startTime As Date = Nothing)
        ShowVideo(device, channel, startTime)
    End Sub

    Public Sub ShowOpenEye(ByVal device As VideoDevice, Optional ByVal channel As Integer = 1, Optional ByVal startTime As Date = Nothing)
        ShowVideo(device, channel, startTime)
    End Sub

    Public Sub Showi3InternationalDVR(ByVal device As VideoDevice, Optional ByVal channel As Integer = 1, Optional ByVal startTime As Date = Nothing)
        ShowVideo(device, channel, startTime)
    End Sub

    Public Sub ShowONSSIDVR(ByVal device As VideoDevice, Optional ByVal channel As Integer = 1, Optional ByVal startTime As Date = Nothing)
        ShowVideo(device, channel, startTime)
    End Sub

    Public Sub ShowValvivioSpecDVR(ByVal device As VideoDevice, Optional ByVal channel As Integer = 1, Optional ByVal startTime As Date = Nothing)
        ShowVideo(device, channel, startTime)
    End Sub

    Public Sub ShowSalientDVR(ByVal device As VideoDevice, Optional ByVal channel As Integer = 1, Optional ByVal startTime As Date = Nothing)
        ShowVideo(device, channel, startTime)
    End Sub

    Public Sub ShowHikvisionDVR(ByVal device As VideoDevice, Optional ByVal channel As Integer = 1, Optional ByVal startTime As Date = Nothing)
        ShowVideo(device, channel, startTime)
    End Sub

    Private Sub ShowVideo(ByVal device As VideoDevice, ByVal channel As Integer, ByVal startTime As Date)
        Dim fromTime As String = If(startTime = Date.MinValue, "live", startTime.ToString(CultureInfo.CurrentCulture))
        ErrorManagement.LogInfo($"Video requested for {device.Name} ({Utils.GetEnumResource(device.Type.ToString())}) at {device.Host}:{device.Port}, channel {channel}, {fromTime}.")
    End Sub

End Module
