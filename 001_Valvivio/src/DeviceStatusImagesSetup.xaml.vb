' Lets the user view, add and clear the picture shown for each device status, and turns each
' status entry into a WPF bitmap for display. DeviceStatusImagesSetup checks
' DatabaseState.CanConnect before each action, then either opens an ImageEditorUI dialog bound to
' the clicked entry or clears the entry's Photo after confirmation. A
' ValvivioDatabaseConnectionLostException during either action is reported as a failed operation.
' CombinedBitmapConverter takes two bound values, a stored photo and the DeviceStatusImage entry.
' It returns the decoded photo when one exists, and otherwise a frozen copy of the built-in
' resource icon for the entry's Status.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports Valvivio.ResourceTools
Imports Valvivio.DAL.DbExtensions


Public Partial Class DeviceStatusImagesSetup
    Implements INotifyPropertyChanged

#Region "PropertyChangedEventHander"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Passes the request on to the shared ApplicationSettings.DeviceStatusImages object rather
    ''' than changing this window's own state.
    ''' </summary>
    Public Sub Refresh()
        ApplicationSettings.DeviceStatusImages.Refresh()
    End Sub

#End Region

#Region "Functions"
    Public Sub New()
        InitializeComponent()
        ' The window is still built when the database is unreachable; the error is only reported,
        ' and each button handler repeats the check before acting.
        If Not DatabaseState.CanConnect Then MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Private Sub DeviceStatusImagesSetup_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        DeviceStatusItemsControl.Focus()
    End Sub

    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs)
        If DatabaseState.CanConnect Then
            Try
                ' The editor gets the same data item as the clicked button, so it works on that
                ' row's status entry.
                Dim ImageEditor As New ImageEditorUI With {
                        .DataContext = DirectCast(sender, FrameworkElement).DataContext
                        }
                Dim ImageEditorWindow As New ValvivioDialogWindow With {
                        .Content = ImageEditor,
                        .ResizeMode = ResizeMode.NoResize,
                        .Title = CStr(GetResource("ImageEditor")),
                        .WindowStartupLocation = WindowStartupLocation.CenterScreen}

                ' ShowDialog blocks until the editor closes; a
                ' ValvivioDatabaseConnectionLostException thrown while it is open lands in the
                ' Catch below and shows the same message as a failed connection check.
                ImageEditorWindow.ShowDialog()
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(GetResource("DatabaseConnectionAddFail")), CStr(GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else
            MessageBox.Show(CStr(GetResource("DatabaseConnectionAddFail")), CStr(GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        If DatabaseState.CanConnect Then
            Try
                ' The cast needs the button's DataContext to be a DeviceStatusImage, that is, the
                ' row's bound entry.
                Dim DeviceStatusImage = DirectCast(DirectCast(sender, Button).DataContext, DeviceStatusImage)

                ' An entry without a Photo has nothing to delete, so the click does nothing and no
                ' prompt appears.
                If DeviceStatusImage.Photo IsNot Nothing Then
                    If HelperFunctions.ConfirmInstantDelete(Utils.GetResource("DeviceStatusImage"),
                                                           Utils.GetEnumResource(DeviceStatusImage.Status), Title) Then
                        ' Deleting means setting the entry's Photo to Nothing; the entry itself
                        ' stays in the list.
                        DeviceStatusImage.Photo = Nothing
                    End If
                End If

            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(GetResource("DatabaseConnectionDeleteFail")), CStr(GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else
            MessageBox.Show(CStr(GetResource("DatabaseConnectionDeleteFail")), CStr(GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub
#End Region
End Class

Partial Public Class CombinedBitmapConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Releases the GDI bitmap handle that Bitmap.GetHbitmap creates in Convert, which the garbage
    ''' collector does not free.
    ''' </summary>
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Boolean

    ''' <summary>
    ''' Expects values(0) to be the stored ValvivioImage or UnsetValue, and values(1) the
    ''' DeviceStatusImage entry; parameter, when given, is the pixel height for decoding the photo.
    ''' Returns Nothing unless there are exactly two values and the second is set.
    ''' </summary>
    Function Convert(ByVal values As Object(), ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim image = New BitmapImage()

        If values.Count = 2 And values(1) IsNot Nothing Then
            If values(1) IsNot DependencyProperty.UnsetValue Then

                ' An unset first binding counts as no photo, which sends the entry down the
                ' built-in icon branch.
                Dim PhotoObject = DirectCast(If(values(0) IsNot DependencyProperty.UnsetValue, values(0), Nothing), ValvivioImage)
                Dim ThumbnailObject As Object = values(1)

                Dim ThumbnailObjectType = ThumbnailObject.GetType()

                'If a device->adds image
                If PhotoObject IsNot Nothing AndAlso
                    ThumbnailObject.GetType Is GetType(DeviceStatusImage) Then
                    Using ms = New MemoryStream(PhotoObject.Image)
                        image.BeginInit()
                        image.StreamSource = ms
                        ' OnLoad makes EndInit read the whole stream, so the bitmap stays usable
                        ' after End Using disposes the MemoryStream.
                        image.CacheOption = BitmapCacheOption.OnLoad
                        If parameter IsNot Nothing Then
                            Try
                                ' For parameter "48", CInt gives 48 and the photo is decoded 48
                                ' pixels high with its width scaled to keep the aspect ratio; a
                                ' parameter CInt cannot convert is ignored and the photo keeps its
                                ' full size.
                                image.DecodePixelHeight = CInt(parameter)
                            Catch ex As Exception

                            End Try
                        End If
                        image.EndInit()
                    End Using
                    Return image
                Else
                    Dim ThumbnailObjectTypeAlert = ThumbnailObject.GetType()

                    Dim DeviceStatusImage = DirectCast(ThumbnailObject, Valvivio.DeviceStatusImage).Status

                    Dim ImageToDisplay As BitmapSource = Nothing
                    Dim iconBmp As Bitmap = Nothing
                    ' Each status maps to the resource bitmap of the matching name, for example
                    ' Battery_Low to "BatteryLowImage"; TryCast yields Nothing when the resource
                    ' is not a Bitmap.
                    Select Case DeviceStatusImage
                        Case Valvivio.Enums.DeviceStatusImages.Unknown
                            iconBmp = TryCast(GetResource("UnknownImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Shunt
                            iconBmp = TryCast(GetResource("ShuntImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Alarm
                            iconBmp = TryCast(GetResource("AlarmImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Warning
                            iconBmp = TryCast(GetResource("WarningImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Armed
                            iconBmp = TryCast(GetResource("ArmedImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Disarmed
                            iconBmp = TryCast(GetResource("DisarmedImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Manual
                            iconBmp = TryCast(GetResource("ManualImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Auto
                            iconBmp = TryCast(GetResource("AutoImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Timed
                            iconBmp = TryCast(GetResource("TimedImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Pulse
                            iconBmp = TryCast(GetResource("PulseImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.DoorArmed
                            iconBmp = TryCast(GetResource("DoorArmedImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.DoorDisarmed
                            iconBmp = TryCast(GetResource("DoorDisarmedImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Card_Or_Keypad
                            iconBmp = TryCast(GetResource("CardOrKeypadImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Card_Only
                            iconBmp = TryCast(GetResource("CardOnlyImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Card_and_Keypad
                            iconBmp = TryCast(GetResource("CardAndKeypadImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Signal_Excellent
                            iconBmp = TryCast(GetResource("SignalExcellentImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Signal_VeryGood
                            iconBmp = TryCast(GetResource("SignalVeryGoodImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Signal_Good
                            iconBmp = TryCast(GetResource("SignalGoodImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Signal_Fair
                            iconBmp = TryCast(GetResource("SignalFairImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Signal_Weak
                            iconBmp = TryCast(GetResource("SignalWeakImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Battery_Normal
                            iconBmp = TryCast(GetResource("BatteryNormalImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Battery_Low
                            iconBmp = TryCast(GetResource("BatteryLowImage"), Bitmap)
                        Case Valvivio.Enums.DeviceStatusImages.Battery_Dead
                            iconBmp = TryCast(GetResource("BatteryDeadImage"), Bitmap)
                    End Select

                    ' GetHbitmap creates a new GDI bitmap owned by this code; the Finally deletes
                    ' it even when the conversion throws, so repeated conversions do not pile up
                    ' GDI handles.
                    Dim iconHandle As IntPtr = iconBmp.GetHbitmap()
                    Try
                        ' The pixels are copied into a WPF BitmapSource, which is why the handle
                        ' can be deleted straight after.
                        ImageToDisplay = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(iconHandle, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
                    Finally
                        DeleteObject(iconHandle)
                    End Try
                    ' Freezing makes the icon read-only so it can be shared across threads without
                    ' change tracking.
                    ImageToDisplay.Freeze()
                    Return ImageToDisplay

                End If
            End If
        End If

        Return Nothing
    End Function
End Class
