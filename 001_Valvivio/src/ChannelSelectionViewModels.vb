''' <summary>
''' The channel (camera number) chosen in the dialog that MainWindow shows before opening an
''' Avigilon, ONSSI, Salient or Hikvision recorder (style AvigilonChannelSelectionStyle). Its Close
''' command clears WasCancelled and closes the window; closed any other way, the choice counts as
''' cancelled and no video opens.
''' </summary>
Friend MustInherit Class ChannelSelectionViewModel
    Inherits DialogViewModel

    ''' <summary>
    ''' Starts at the first camera.
    ''' </summary>
    Public Property ChannelNumber As Integer = 1

    ''' <summary>
    ''' The recorder whose channel is chosen; Nothing for Avigilon, whose dialog opens without it.
    ''' </summary>
    Public ReadOnly Property Device As VideoDevice

    Protected Sub New(ByVal device As VideoDevice)
        Me.Device = device
    End Sub

End Class

Friend Class AvigilonChannelSelectionViewModel
    Inherits ChannelSelectionViewModel

    Public Sub New()
        MyBase.New(Nothing)
    End Sub

End Class

Friend Class ONSSIChannelSelectionViewModel
    Inherits ChannelSelectionViewModel

    Public Sub New(ByVal device As VideoDevice)
        MyBase.New(device)
    End Sub

End Class

Friend Class SalientChannelSelectionViewModel
    Inherits ChannelSelectionViewModel

    Public Sub New(ByVal device As VideoDevice)
        MyBase.New(device)
    End Sub

End Class

Friend Class HikvisionChannelSelectionViewModel
    Inherits ChannelSelectionViewModel

    Public Sub New(ByVal device As VideoDevice)
        MyBase.New(device)
    End Sub

End Class
