''' <summary>
''' Base of the view models of one device (panel, I/O board): the view model's ID, change
''' notices, validation messages and the Validate each device view model writes, all from
''' ViewModelBase.
''' </summary>
Friend MustInherit Class DeviceViewModelBase
    Inherits ViewModelBase
End Class
