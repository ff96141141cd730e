' Defines a menu type and the items it shows. Each item turns a resource key into display text,
' and can follow renames of a bound device or map. Every item constructor first runs the key-only
' one, which looks up the text in BubbleBarResources. The other two constructors add an image and
' extra text, or a data context whose PropertyChanged events update Details. Only SubMenuIsOpen
' and the two rename handlers raise PropertyChanged, so setting the other properties directly does
' not refresh bindings.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports Valvivio.ResourceTools

Public Class BubbleBarMenu
    Inherits Menu

End Class

Class BubbleBarMenuItem
    Implements INotifyPropertyChanged

    Private _subMenuIsOpen As Boolean
    Private _Image As BitmapImage

    Private _DetailsKey As String
    Private _Details As String

    Private _MoreDetails As String
    Private _DataContext As Object

    ''' <summary>
    ''' Child items. The constructors always start this as an empty list, so it is non-null unless a
    ''' caller assigns Nothing.
    ''' </summary>
    Private _SubMenu As List(Of BubbleBarMenuItem)

    Public Property Image As BitmapImage
        Get
            Return _Image
        End Get
        Set(value As BitmapImage)
            _Image = value
        End Set
    End Property

    Public Property DetailsKey As String
        Get
            Return _DetailsKey
        End Get
        Set(value As String)
            _DetailsKey = value
        End Set
    End Property

    Public Property Details As String
        Get
            Return _Details
        End Get
        Set(value As String)
            _Details = value
        End Set
    End Property

    Public Property MoreDetails As String
        Get
            Return _MoreDetails
        End Get
        Set(value As String)
            _MoreDetails = value
        End Set
    End Property

    Public Property DataContext As Object
        Get
            Return _DataContext
        End Get
        Set(value As Object)
            _DataContext = value
        End Set
    End Property

    Public Property SubMenu As List(Of BubbleBarMenuItem)
        Get
            Return _SubMenu
        End Get
        Set(value As List(Of BubbleBarMenuItem))
            _SubMenu = value
        End Set
    End Property

    Public Property SubMenuIsOpen As Boolean
        Get
            Return _subMenuIsOpen
        End Get
        Set(value As Boolean)
            _subMenuIsOpen = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SubMenuIsOpen"))
        End Set
    End Property

    Public Sub New(key As String)
        DetailsKey = key
        Details = LocalizationExtension.GetResource(key, "BubbleBarResources")

        ' A null or empty lookup result falls back to the raw key, so a key with no resource, such
        ' as "Save", is shown as "Save".
        If String.IsNullOrEmpty(Details) Then
            Details = key
        End If

        SubMenu = New List(Of BubbleBarMenuItem)
    End Sub

    Public Sub New(imgUriSource As String, key As String)
        Me.New(key)
        Image = New BitmapImage(New Uri(imgUriSource, UriKind.RelativeOrAbsolute))
        ' Looks up the key plus "Info", so "Save" becomes "SaveInfo". Unlike Details, this has no
        ' fallback, so MoreDetails can stay empty.
        MoreDetails = LocalizationExtension.GetResource(key & "Info", "BubbleBarResources")
    End Sub

    Public Sub New(key As String, dataContext As Object)
        Me.New(key)
        Me.DataContext = dataContext

        ' This matches the exact runtime type, so a subclass of VideoDevice or Map gets no
        ' handler. dataContext must not be Nothing, because GetType is called on it.
        Select Case Me.DataContext.GetType()
            Case GetType(VideoDevice)
                AddHandler DirectCast(Me.DataContext, VideoDevice).PropertyChanged, AddressOf VideoDeviceChanged
            Case GetType(Map)
                AddHandler DirectCast(Me.DataContext, Map).PropertyChanged, AddressOf MapChanged
        End Select
    End Sub

    Private Sub VideoDeviceChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Contains matches any property name that includes "Name", such as "DisplayName".
        ' DetailsKey and Details both take the new name, but only a change to Details is
        ' announced.
        If e.PropertyName.Contains("Name") Then
            Dim Device As VideoDevice = CType(DataContext, VideoDevice)
            DetailsKey = Device.Name
            Details = Device.Name
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Details"))
        End If
    End Sub

    Private Sub MapChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName.Contains("Name") Then
            Dim map As Map = CType(DataContext, Map)
            DetailsKey = map.Name
            Details = map.Name
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Details"))
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
