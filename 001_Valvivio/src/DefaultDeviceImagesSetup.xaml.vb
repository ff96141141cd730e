' Backs the window where each device type's default picture is managed, and supplies the converter
' that renders those pictures. The add and delete handlers each check the database connection
' first. They also catch a lost-connection exception raised during the work, showing the matching
' localized error in either case. Adding opens an image editor in a modal dialog bound to the
' clicked item, and deleting clears the item's Photo after confirmation.
' DeviceImageBitmapConverter takes a stored image and its owning item and yields a WPF bitmap.
' Without a stored image it falls back to an application resource picture chosen by device type.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools.LocalizationExtension

Partial Public Class DefaultDeviceImagesSetup
    Implements INotifyPropertyChanged


    Public Sub New()
        InitializeComponent()

        ' Only warns: the window is still built when the database cannot be reached, and each
        ' handler below checks the connection again before acting.
        If (Not DatabaseState.CanConnect) Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub


    Private Sub DefaultDeviceImagesSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Puts keyboard focus on the item list once the window has loaded, so it can be navigated
        ' without clicking first.
        DeviceItemsControl.Focus()
    End Sub

    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs)
        If (Not DatabaseState.CanConnect) Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                Dim imageEditorUI As New ImageEditorUI()
                ' The editor binds to the same object as the clicked element, so it works on the
                ' item behind that row.
                imageEditorUI.DataContext = CType(sender, FrameworkElement).DataContext

                Dim dialog As New ValvivioDialogWindow()
                dialog.Content = imageEditorUI
                dialog.ResizeMode = ResizeMode.NoResize
                dialog.Title = GetResource("ImageEditor", Nothing)

                dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
                ' ShowDialog blocks until the editor closes, and a connection loss raised while it
                ' runs is reported by the Catch below.
                dialog.ShowDialog()
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(GetResource("DatabaseConnectionAddFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        If (Not DatabaseState.CanConnect) Then
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                Dim deviceImage As DefaultDeviceImage = CType(CType(sender, Button).DataContext, DefaultDeviceImage)
                ' When no photo is set there is nothing to delete and no confirmation is asked
                ' for; the prompt names the item by its localized device type.
                If (deviceImage.Photo IsNot Nothing) Then
                    If (HelperFunctions.ConfirmInstantDelete(GetResource("DefaultDeviceImage", Nothing), Utils.GetEnumResource(deviceImage.Type), Nothing)) Then
                        ' Setting Photo to Nothing is the whole delete in this handler; nothing
                        ' else on the item is changed here.
                        deviceImage.Photo = Nothing
                    End If
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(GetResource("DatabaseConnectionDeleteFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Public Sub Refresh()
        ' Reloads the shared default-image collection held in ApplicationSettings, so bindings to
        ' it see the current data.
        ApplicationSettings.DefaultDeviceImages.Refresh()
    End Sub


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

End Class

Public Class DeviceImageBitmapConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Frees the GDI bitmap handle that GetHbitmap creates, which the managed Bitmap does not
    ''' release on its own.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Expects values(0) to be the stored image and values(1) the item that owns it, with
    ''' parameter, when given, as a pixel height for decoding. Returns Nothing while the binding is
    ''' incomplete, for instance when values(1) is still UnsetValue.
    ''' </summary>
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim result As New BitmapImage()
        Dim imageObj As ValvivioImage
        Dim val, bindingObj As Object
        If (values.Count() = 2 And (values(1) IsNot Nothing AndAlso values(1) IsNot DependencyProperty.UnsetValue)) Then
            ' UnsetValue means the first binding has not resolved yet, so it is treated the same
            ' as having no image.
            imageObj = If(values(0) IsNot DependencyProperty.UnsetValue, CType(values(0), ValvivioImage), Nothing)
            bindingObj = values(1)
            Dim tempType As Type = bindingObj.GetType()
            If (imageObj IsNot Nothing AndAlso bindingObj.GetType() Is GetType(DefaultDeviceImage)) Then
                ' Decodes the stored bytes. CacheOption OnLoad reads the whole stream during
                ' EndInit, which lets the MemoryStream be disposed when Using ends, before the
                ' bitmap is returned.
                Using memStream As New IO.MemoryStream(CType(values(0).Image, Byte()))
                    result.BeginInit()
                    result.StreamSource = memStream
                    result.CacheOption = BitmapCacheOption.OnLoad
                    If (parameter IsNot Nothing) Then
                        Try
                            ' Decoding at a fixed height such as 64 keeps thumbnails small, and
                            ' WPF scales the width to keep the aspect ratio. A parameter that CInt
                            ' cannot convert is ignored, and the full size is decoded.
                            result.DecodePixelHeight = CInt(parameter)
                        Catch ex As Exception
                        End Try
                    End If
                    result.EndInit()
                End Using
                Return result
            Else
                Dim bindingType As Type = bindingObj.GetType()
                ' Without a stored image, the picture comes from an application resource picked by
                ' the item's device type; an unlisted type gives Nothing, so no image is shown.
                Select Case CType(bindingObj, DefaultDeviceImage).Type
                    Case Enums.DeviceType.Door
                        val = GetResource("DefaultDoorImage", Nothing)
                    Case Enums.DeviceType.Reader
                        val = GetResource("DefaultReaderImage", Nothing)
                    Case Enums.DeviceType.Output
                        val = GetResource("DefaultOutputImage", Nothing)
                    Case Enums.DeviceType.Input
                        val = GetResource("DefaultInputImage", Nothing)
                    Case Enums.DeviceType.IOCBInput
                        val = GetResource("DefaultIOCBInputImage", Nothing)
                    Case Enums.DeviceType.IOCBOutput
                        val = GetResource("DefaultIOCBOutputImage", Nothing)
                    Case Enums.DeviceType.Floor
                        val = GetResource("DefaultFloorImage", Nothing)
                    Case Enums.DeviceType.Partition
                        val = GetResource("DefaultPartitionImage", Nothing)
                    Case Enums.DeviceType.Zone
                        val = GetResource("DefaultZoneImage", Nothing)
                    Case Enums.DeviceType.Camera
                        val = GetResource("DefaultCameraImage", Nothing)
                    Case Enums.DeviceType.Area
                        val = GetResource("DefaultAreaImage", Nothing)
                    Case Enums.DeviceType.GatewayV3
                        val = GetResource("DefaultGatewayImage", Nothing)
                    Case Else
                        val = Nothing
                End Select
                If (val Is Nothing) Then
                    Return Nothing
                Else
                    Dim bitmap As System.Drawing.Bitmap = TryCast(val, System.Drawing.Bitmap)
                    ' WPF cannot use a GDI+ Bitmap directly, so it is copied through a GDI handle
                    ' into a BitmapSource. The Finally deletes that handle even if the copy
                    ' throws.
                    Dim hbitmap As IntPtr = bitmap.GetHbitmap()
                    Dim source As BitmapSource
                    Try
                        source = Imaging.CreateBitmapSourceFromHBitmap(hbitmap, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
                    Finally
                        DeleteObject(hbitmap)
                    End Try
                    ' Freezing makes the BitmapSource read-only, so it can be shared and used from
                    ' other threads by the binding.
                    source.Freeze()
                    Return source
                End If
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As [Object]() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
