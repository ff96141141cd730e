' Defines two small data types: a placeholder that pairs a device with a separate copy of its
' name, and an Image subclass that carries an image extension value.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls.Docking
Public Class DeviceNamePlaceholder
    ''' <summary>
    ''' Leaves both Device and DeviceName as Nothing until they are set.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal d As Device)
        Me.Device = d
        ' The name is copied here, so later edits to DeviceName do not change the device's own
        ' Name.
        DeviceName = d.Name
    End Sub
    Private _Device As Device
    Public Property Device() As Device
        Get
            Return _Device
        End Get
        Set(value As Device)
            _Device = value
        End Set
    End Property

    Private _DeviceName As String
    Public Property DeviceName() As String
        Get
            Return _DeviceName
        End Get
        Set(ByVal value As String)
            _DeviceName = value
        End Set
    End Property

End Class
Public Class TemplateImage
    Inherits Image

    ''' <summary>
    ''' Holds the enum's zero value until Extension is set.
    ''' </summary>
    Private _Extension As Enums.ImageExtension
    Public Property Extension() As Enums.ImageExtension
        Get
            Return _Extension
        End Get
        Set(ByVal value As Enums.ImageExtension)
            _Extension = value
        End Set
    End Property
End Class
