' Hosts a Telerik image editor inside a dialog window and stores the resulting picture on whatever
' object is the DataContext (a Person, ValvivioPrincipal, Site, Device or one of the image holder
' types). On load it picks one of three entry paths: editing an existing image, capturing from a
' webcam through an Expression Encoder LiveJob shown in a popup, or asking the user for a file
' straight away. Files and snapshots are loaded into the editor and a crop tool is started with an
' aspect ratio chosen per target. The overridden save command raises ImageSaved, which writes the
' image to the DataContext and closes the dialog. The camera job is stopped and disposed when the
' control unloads.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Microsoft.Expression.Encoder.Devices
Imports Microsoft.Expression.Encoder.Live
Imports System.Drawing
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Runtime.InteropServices
Imports Telerik.Windows.Media.Imaging.ImageEditorCommands
Imports Telerik.Windows.Media.Imaging.FormatProviders
Imports Telerik.Windows.Media.Imaging
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Media.Imaging.Tools

Partial Public Class ImageEditorUI
    Implements IDisposable

    ''' <summary>
    ''' Replaces the editor's built-in save command so that saving raises ImageSaved here instead of
    ''' the default save.
    ''' </summary>
    Private ImageSaveOverride As SaveImageOverrideCommand
    ''' <summary>
    ''' Replaces the editor's built-in open command so that opening goes back through
    ''' AddImageInEditor.
    ''' </summary>
    Private OpenImageOverride As OpenImageOverrideCommand

    ''' <summary>
    ''' Shared routed commands for starting, stopping and snapshotting the camera; the matching
    ''' _Executed and _CanExecute methods below carry their logic.
    ''' </summary>
    Public Shared CameraStart As New RoutedUICommand
    Public Shared CameraStop As New RoutedUICommand
    Public Shared CameraSnapshot As New RoutedCommand

    Private Const EC_DEVICE_LOST = &H1F
    Private DriverVersion As String
    Private FrameSize As Size
    Private PluginVersion As String
    ''' <summary>
    ''' Path of the temporary JPEG written by a camera snapshot; ImageSaved deletes it once the
    ''' image has been stored.
    ''' </summary>
    Public SavedImageName As String
    Private Snaps As Integer = 0
    ''' <summary>
    ''' When True, saving replaces an existing image (for a Person, the photo at ImageIndex) instead
    ''' of adding a new one.
    ''' </summary>
    Public IsEditing As Boolean
    Public ImageIndex As Integer
    ''' <summary>
    ''' Copied into the shared ImageExtension when a Person's existing photo is being edited.
    ''' </summary>
    Public ExistingImageExtension As String
    ''' <summary>
    ''' Shared by every instance, so the last file opened in any editor sets it; AddImageInEditor
    ''' derives it from the chosen file's extension.
    ''' </summary>
    Public Shared ImageExtension As String

    ''' <summary>
    ''' The live encoding job and its device source are created together in LoadCamera; StopJob
    ''' detaches the source but keeps the job until the next LoadCamera or Dispose.
    ''' </summary>
    Private _job As LiveJob
    Private _deviceSource As LiveDeviceSource

    Public Shared OriginalSize As Integer

    ''' <summary>
    ''' Width divided by height for the crop tool; 0.75 gives a 3:4 portrait frame, 1.333... gives
    ''' 4:3 landscape.
    ''' </summary>
    Private CropAspectRatio As Double

    Private Delegate Sub MoveImageFileDelegate(ByVal imageName As String)


    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The setup depends on the Telerik control's own Loaded event, because its ImageEditor and
        ' command properties are used there.
        AddHandler TelerikImageEditorUI.Loaded, AddressOf TelerikImageEditorUI_Loaded
    End Sub

    Private Sub TelerikImageEditorUI_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim devices As System.Collections.ObjectModel.Collection(Of EncoderDevice) = Nothing
        Try
            ' Any failure while enumerating capture devices is swallowed; devices then stays
            ' Nothing and the camera path below is skipped, so the user falls through to the file
            ' dialog.
            devices = EncoderDevices.FindDevices(EncoderDeviceType.Video)

        Catch ex As Exception
        End Try

        ' The sender is the RadImageEditorUI, so both override commands act on the same inner
        ' ImageEditor.
        ImageSaveOverride = New SaveImageOverrideCommand(TryCast(sender, RadImageEditorUI).ImageEditor)
        AddHandler ImageSaveOverride.ImageSaved, AddressOf ImageSaved

        TelerikImageEditorUI.SaveCommand = ImageSaveOverride

        OpenImageOverride = New OpenImageOverrideCommand(TryCast(sender, RadImageEditorUI).ImageEditor)
        AddHandler OpenImageOverride.ImageOpenedEvent, AddressOf ImageOpened

        TelerikImageEditorUI.OpenCommand = OpenImageOverride


        ' Runs on every undo, redo or new image, so the zoom reset below applies each time.
        AddHandler TelerikImageEditorUI.ImageEditor.History.CurrentImageChanged, AddressOf History_CurrentImageChanged

        TelerikImageEditorUI.IsOpenButtonVisible = True

        DeviceListGrid.Visibility = Windows.Visibility.Collapsed
        ' Default height without the device picker; it grows to 700 when the picker row is shown.
        LayoutRoot.Height = 675
        CropAspectRatio = 0.75

        ' Three exclusive paths: edit an existing image, offer the webcam for a Person when
        ' devices exist, or open a file dialog immediately.
        If IsEditing Then
            If Me.DataContext.GetType() = GetType(Person) Then
                ' A user who has neither the add nor the delete photo role cannot swap the
                ' Person's photo for another file, so the Open button is hidden.
                If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-PersonPhotos") AndAlso _
                    Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-PersonPhotos") Then
                    TelerikImageEditorUI.IsOpenButtonVisible = False
                End If

                ImageExtension = ExistingImageExtension
            End If

        ElseIf Not devices Is Nothing AndAlso devices.Count > 0 AndAlso Me.DataContext.GetType() = GetType(Person) Then

            ' With a single camera there is nothing to choose, so the device list stays collapsed.
            If devices.Count > 1 Then
                DeviceListGrid.Visibility = Windows.Visibility.Visible
                LayoutRoot.Height = 700
            End If

            For Each device As EncoderDevice In devices
                WebCamDevices.Items.Add(device.Name)
            Next

            WebCamDevices.SelectedIndex = 0
            ' The camera popup does not follow its owner window on its own, so the window's moves
            ' are relayed to OnLocationChanged.
            AddHandler CType(Me.Parent, ValvivioDialogWindow).LocationChanged, AddressOf OnLocationChanged

        Else
            AddImageInEditor()
        End If

    End Sub

    Protected Sub OnLocationChanged(ByVal sender As Object, ByVal e As EventArgs)
        If CameraPopup.IsOpen Then
            ' Shift the popup horizontally
            ' Here I am "forcing" a change in the Offset (changed from minus the Width to ...
            ' ... minus Width less 1)
            Dim dRHOffset As Double = CameraPopup.HorizontalOffset
            ' Writing a different offset and then the original back makes the popup recompute its
            ' screen position against the moved window; setting the same value alone would not
            ' count as a change.
            CameraPopup.HorizontalOffset = dRHOffset + 1
            CameraPopup.HorizontalOffset = dRHOffset
        End If
    End Sub

    Private Sub History_CurrentImageChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not TelerikImageEditorUI.Image Is Nothing Then
            ' Runs only when an image is present; in the Telerik editor a scale factor of 0 lets
            ' the image fit the available area rather than keeping the previous zoom.
            TelerikImageEditorUI.ImageEditor.ScaleFactor = 0
        End If
    End Sub

    Private Sub ImageEditorUI_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        TelerikImageEditorUI.Focus()
    End Sub

    Private Sub ImageEditorUI_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        ' The camera is stopped before Dispose so the device source is detached while the job
        ' still exists.
        StopJob()
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' closeOnCancel is True on first load, so cancelling the dialog closes the whole window; from
    ''' the Open button it is False and the editor stays open.
    ''' </summary>
    Private Sub AddImageInEditor(Optional ByVal closeOnCancel As Boolean = True)
        ' Configure open file dialog box
        Dim dlg = New Microsoft.Win32.OpenFileDialog()
        dlg.Filter = "All images|*.jpg;*.jpeg;*.bmp;*.gif;*.png;*.tif;*.tiff;*.hpd;*.jxr;*.wdp|JPEG image|*.jpg;*.jpeg;|Windows BMP image|*.bmp|GIF image|*.gif|PNG image|*.png|TIFF image|*.tif;*.tiff"
        dlg.FilterIndex = 1

        ' Show open file dialog box
        ' Process open file dialog box results 
        If dlg.ShowDialog().GetValueOrDefault() Then

            ' Strips the leading dot and lowercases, e.g. "Photo.JPG" gives ".JPG", then ".jpg",
            ' then Substring(1, 3) = "jpg".
            ImageExtension = Path.GetExtension(dlg.SafeFileName).ToLower.Substring(1, Path.GetExtension(dlg.SafeFileName).Length - 1)

            ' -1 marks an extension with no Enums.ImageExtension member; this TryParse overload is
            ' case-sensitive, so the lowercase text must match a member name exactly.
            Dim imageExtensionValue As Enums.ImageExtension = -1
            If Not System.Enum.TryParse(ImageExtension, imageExtensionValue) Then imageExtensionValue = -1

            Dim imageFormat As ImageFormat = Nothing
            ' Only recognised extensions are checked against ValvivioImage's format list; an
            ' unrecognised one skips this check and goes on to the Telerik format provider lookup.
            If imageExtensionValue > -1 Then
                imageFormat = ValvivioImage.GetImageFormat(imageExtensionValue)

                If imageFormat Is Nothing Then
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("UnsupportedFileFormat"), ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing))
                    Exit Sub
                End If
            End If


            Try
                ' GIF and TIFF images bypass the editor entirely: their raw bytes are stored on
                ' the DataContext as-is, with no cropping, and the dialog closes.
                If ImageExtension = "gif" OrElse ImageExtension = "tif" OrElse ImageExtension = "tiff" Then

                    Try
                        Dim stream As FileStream = New FileStream(dlg.FileName, FileMode.Open, FileAccess.Read, FileShare.Read)

                        Try
                            ' The buffer is sized from the stream length, so a 2048-byte file
                            ' gives indices 0 to 2047, and the file is read with one Read call.
                            Dim imageArray() As Byte = New Byte(stream.Length - 1) {}
                            stream.Read(imageArray, 0, stream.Length)

                            'exists, just modify directly
                            Select Case Me.DataContext.GetType()
                                Case GetType(Person)
                                    DirectCast(Me.DataContext, Person).Photos.Add(New ValvivioImage(DirectCast(Me.DataContext, Person), imageArray, Enums.ImageType.Normal, imageExtensionValue))
                                Case GetType(ValvivioPrincipal)
                                    DirectCast(Me.DataContext, ValvivioPrincipal).Photo = New ValvivioImage(DirectCast(Me.DataContext, ValvivioPrincipal), imageArray, Enums.ImageType.Normal, imageExtensionValue)
                                Case GetType(DeviceStatusImage)
                                    ' Device-related targets are stored as Graphic images; people,
                                    ' principals and sites as Normal.
                                    DirectCast(Me.DataContext, DeviceStatusImage).Photo = New ValvivioImage(Me.DataContext, imageArray, Enums.ImageType.Graphic, imageExtensionValue)
                                Case GetType(Site)
                                    DirectCast(Me.DataContext, Site).Photo = New ValvivioImage(Me.DataContext, imageArray, Enums.ImageType.Normal, imageExtensionValue)
                                Case GetType(DefaultDeviceImage)
                                    DirectCast(Me.DataContext, DefaultDeviceImage).Photo = New ValvivioImage(Me.DataContext, imageArray, Enums.ImageType.Graphic, imageExtensionValue)
                                Case Else
                                    ' TypeOf also matches types derived from Device, which the
                                    ' exact-type cases above cannot.
                                    If TypeOf Me.DataContext Is Device Then
                                        DirectCast(Me.DataContext, Device).Photo = New ValvivioImage(Me.DataContext, imageArray, Enums.ImageType.Graphic, imageExtensionValue)
                                    End If
                            End Select

                        Finally
                            If stream IsNot Nothing Then stream.Dispose()
                        End Try

                        ' The dialog closes after the bytes are stored, even if no case above
                        ' matched the DataContext type.
                        CType(Me.Parent, ValvivioDialogWindow).Close()
                        Exit Sub

                    Catch ex As Exception
                        ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Unable to open image for editing", Environment.NewLine, ex.ToString, ex.StackTrace))
                        HelperFunctions.DisplayErrorMessage(LocalizationManager.GetString("ImageEditor_TheFileCannotBeOpened"), ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing))
                        Exit Sub
                    End Try

                Else
                    Using stream As Stream = dlg.OpenFile
                        ' All other extensions are decoded by Telerik's provider for that
                        ' extension and shown in the editor for cropping and saving.
                        Dim formatProvider As IImageFormatProvider = ImageFormatProviderManager.GetFormatProviderByExtension(ImageExtension)
                        If formatProvider Is Nothing Then
                            Dim builder As New StringBuilder
                            builder.Append(String.Format("{0}: ", LocalizationManager.GetString("UnableToFindFormatProviderForExtension"))).Append(ImageExtension).Append(" .")
                            Dim commandErrorEventArgs As CommandErrorEventArgs = New ImageEditorCommands.CommandErrorEventArgs(New InvalidOperationException(builder.ToString()))
                            If Not commandErrorEventArgs.Handled Then
                                HelperFunctions.DisplayErrorMessage(LocalizationManager.GetString("ImageEditor_UnsupportedFileFormat"), ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing))
                            End If
                            Exit Sub
                        Else
                            TelerikImageEditorUI.Image = formatProvider.Import(stream)
                        End If

                    End Using
                End If

                ' People and principals keep the portrait ratio set on load; other targets follow
                ' the picture's orientation, e.g. 800x600 gives 4:3 and 600x800 gives 3:4, and a
                ' square image counts as landscape.
                If Me.DataContext.GetType() <> GetType(Person) AndAlso Me.DataContext.GetType() <> GetType(ValvivioPrincipal) Then

                    If TelerikImageEditorUI.Image.Width >= TelerikImageEditorUI.Image.Height Then
                        CropAspectRatio = 1.3333333333333333
                    Else
                        CropAspectRatio = 0.75
                    End If

                End If


                ' Queued on the dispatcher so the crop tool starts after the editor has taken in
                ' the new image.
                Me.Dispatcher.BeginInvoke(Sub()
                                              Dim valvivioCrop As New CropTool
                                              valvivioCrop.AspectRatio = CropAspectRatio
                                              TelerikImageEditorUI.ImageEditor.ExecuteTool(valvivioCrop)
                                          End Sub)

            Catch ex As System.IO.IOException
                ' An IOException while opening is reported as a locked file.
                Dim commandErrorEventArgs As ImageEditorCommands.CommandErrorEventArgs = New ImageEditorCommands.CommandErrorEventArgs(ex)
                If Not commandErrorEventArgs.Handled Then
                    HelperFunctions.DisplayErrorMessage(LocalizationManager.GetString("ImageEditor_TheFileIsLocked"), ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing))
                End If
            Catch ex As Exception
                Dim commandErrorEventArgs As Telerik.Windows.Media.Imaging.ImageEditorCommands.CommandErrorEventArgs = New ImageEditorCommands.CommandErrorEventArgs(ex)
                If Not commandErrorEventArgs.Handled Then
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Unable to open Image for Editing", Environment.NewLine, ex.ToString, ex.StackTrace))
                    HelperFunctions.DisplayErrorMessage(LocalizationManager.GetString("ImageEditor_TheFileCannotBeOpened"), ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing))
                End If
            End Try

        ElseIf closeOnCancel Then
            CType(Me.Parent, ValvivioDialogWindow).Close()
        End If


    End Sub

    ''' <summary>
    ''' Runs when the overridden save command finishes; the Finally block closes the dialog whether
    ''' storing succeeded or failed.
    ''' </summary>
    Private Sub ImageSaved(ByVal sender As System.Object, ByVal e As ImageSavedEventArgs)

        ' Holds the target's name for the error message; it stays empty for DeviceStatusImage and
        ' for any failure that happens before it is set.
        Dim actionString As String = String.Empty

        Try

            If IsEditing Then
                ' In edit mode only Person and Site are updated; any other DataContext type stores
                ' nothing but the dialog still closes.
                Select Case Me.DataContext.GetType()
                    Case GetType(Person)
                        ' Replaces the image of the photo being edited in place, so the Person's
                        ' photo count is unchanged.
                        DirectCast(Me.DataContext, Person).Photos(Me.ImageIndex).Image = e.NewImage
                        actionString = DirectCast(Me.DataContext, Person).Name

                    Case GetType(Site)
                        DirectCast(Me.DataContext, Site).Photo.Image = e.NewImage
                        actionString = DirectCast(Me.DataContext, Site).Name

                End Select

            Else
                Select Case Me.DataContext.GetType()
                    Case GetType(Person)
                        DirectCast(Me.DataContext, Person).Photos.Add(New ValvivioImage(DirectCast(Me.DataContext, Person), e.NewImage, Enums.ImageType.Normal, e.SaveImageExtension))
                        actionString = DirectCast(Me.DataContext, Person).Name
                    Case GetType(ValvivioPrincipal)
                        DirectCast(Me.DataContext, ValvivioPrincipal).Photo = New ValvivioImage(DirectCast(Me.DataContext, ValvivioPrincipal), e.NewImage, Enums.ImageType.Normal, e.SaveImageExtension)
                        actionString = DirectCast(Me.DataContext, ValvivioPrincipal).Name

                    Case GetType(DeviceStatusImage)
                        DirectCast(Me.DataContext, DeviceStatusImage).Photo = New ValvivioImage(Me.DataContext, e.NewImage, Enums.ImageType.Graphic, e.SaveImageExtension)
                    Case GetType(Site)
                        DirectCast(Me.DataContext, Site).Photo = New ValvivioImage(Me.DataContext, e.NewImage, Enums.ImageType.Normal, e.SaveImageExtension)
                        actionString = DirectCast(Me.DataContext, Site).Name
                    Case GetType(DefaultDeviceImage)
                        DirectCast(Me.DataContext, DefaultDeviceImage).Photo = New ValvivioImage(Me.DataContext, e.NewImage, Enums.ImageType.Graphic, e.SaveImageExtension)
                        actionString = DirectCast(Me.DataContext, DefaultDeviceImage).Type.ToString
                    Case Else
                        If TypeOf Me.DataContext Is Device Then
                            DirectCast(Me.DataContext, Device).Photo = New ValvivioImage(Me.DataContext, e.NewImage, Enums.ImageType.Graphic, e.SaveImageExtension)
                            actionString = DirectCast(Me.DataContext, Device).Name
                        End If

                End Select

            End If

            ' Removes the temporary snapshot file once its image has been stored; it stays Nothing
            ' when the image came from a file.
            If SavedImageName IsNot Nothing Then File.Delete(SavedImageName)

            e.Dispose()

        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionAddFailMessage()

        Catch ex As Exception
            Dim imageMessageTitle As String = ResourceTools.LocalizationExtension.GetResource("AddPhoto", Nothing)
            Dim imageMessage As String = String.Format("{0} {1} ", ResourceTools.LocalizationExtension.GetResource("ErrorAddingPhotoTo", Nothing), actionString)

            ' Editing uses its own title and message; the add message names the target through
            ' actionString.
            If IsEditing Then
                imageMessageTitle = ResourceTools.LocalizationExtension.GetResource("EditPhoto", Nothing)
                imageMessage = ResourceTools.LocalizationExtension.GetResource("ErrorEditingPhoto", Nothing)
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Edit Person's Photo Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            Else
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Add Photo to Person Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            End If

            HelperFunctions.DisplayErrorMessage(imageMessage, imageMessageTitle)

        Finally
            CType(Me.Parent, ValvivioDialogWindow).Close()
        End Try
    End Sub

    Private Sub ImageOpened()
        ' Cancelling the file dialog from the Open button leaves the editor as it was instead of
        ' closing it.
        AddImageInEditor(False)
    End Sub

    Private Sub CameraStart_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)

        'Clear Image
        If Not Me.TelerikImageEditorUI.Image Is Nothing Then
            ' The current image is cleared so the live preview starts from an empty editor.
            Me.TelerikImageEditorUI.Image = Nothing
        End If

        'Restart the job with the new settings
        LoadCamera()

    End Sub

    Private Sub CameraStart_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)

        e.CanExecute = True
        ' Starting requires at least one listed camera and no preview already showing.
        If WebCamDevices.Items.Count = 0 OrElse CameraPopup.IsOpen Then
            e.CanExecute = False
        End If

    End Sub

    Private Sub CameraStop_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        CameraPopup.IsOpen = False
        StopJob()
    End Sub

    Private Sub CameraStop_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Stopping is only offered while the preview popup is open.
        If CameraPopup.IsOpen Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub CameraSnapshot_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)

        ' Each snapshot gets a new temporary file; its path is kept in SavedImageName so
        ' ImageSaved can delete it.
        Dim fileName As String = Path.GetTempFileName()

        Using bmp As New Bitmap(panelVideoPreview.Width, panelVideoPreview.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                ' Grabs the on-screen pixels of the preview panel, from its client origin in
                ' screen coordinates, instead of reading a frame from the encoder.
                g.CopyFromScreen(panelVideoPreview.PointToScreen(New Point(panelVideoPreview.ClientRectangle.X, panelVideoPreview.ClientRectangle.Y)), Point.Empty, panelVideoPreview.Bounds.Size)
            End Using

            bmp.Save(fileName, ImageFormat.Jpeg)

        End Using

        Dim fileStream As New IO.FileStream(fileName, FileMode.Open)

        ' The snapshot was saved as JPEG, so the JPEG provider decodes it regardless of
        ' ImageExtension.
        Dim _formatProvider As Telerik.Windows.Media.Imaging.FormatProviders.IImageFormatProvider = Telerik.Windows.Media.Imaging.FormatProviders.ImageFormatProviderManager.GetFormatProviderByExtension("jpeg")


        Me.TelerikImageEditorUI.Image = _formatProvider.Import(fileStream)
        ' The popup is closed before StopJob, which also enables Start again and disables Stop and
        ' Snapshot through their CanExecute checks.
        CameraPopup.IsOpen = False
        SavedImageName = fileName
        fileStream.Close()

        StopJob()

        ' Same deferred crop as after opening a file, using the ratio currently set.
        Me.Dispatcher.BeginInvoke(Sub()
                                      Dim valvivioCrop As New CropTool
                                      valvivioCrop.AspectRatio = CropAspectRatio
                                      TelerikImageEditorUI.ImageEditor.ExecuteTool(valvivioCrop)
                                  End Sub)

    End Sub

    Private Sub CameraSnapshot_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)

        e.CanExecute = True
        ' A snapshot needs a camera and a visible preview to copy from.
        If WebCamDevices.Items.Count = 0 OrElse Not CameraPopup.IsOpen Then
            e.CanExecute = False
        End If

    End Sub

    Private Sub StopJob()

        ' Needs both objects; after one stop _deviceSource is Nothing, so repeated calls do
        ' nothing.
        If Not _job Is Nothing AndAlso Not _deviceSource Is Nothing Then
            _job.StopEncoding()
            _job.RemoveDeviceSource(_deviceSource)

            ' The preview window is cleared before the source reference is dropped, unbinding it
            ' from the panel handle.
            _deviceSource.PreviewWindow = Nothing
            _deviceSource = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Enumerates the devices again and returns, via ByRef, the first one whose name matches the
    ''' selected list entry, or Nothing when none does.
    ''' </summary>
    Private Sub GetSelectedVideoDevices(ByRef video As EncoderDevice)
        video = Nothing

        For Each device As EncoderDevice In EncoderDevices.FindDevices(EncoderDeviceType.Video)
            If String.Compare(device.Name, WebCamDevices.SelectedValue) = 0 Then
                video = device
                Exit For
            End If
        Next
    End Sub

    Private Sub LoadCamera()

        ' Any running preview is closed and stopped first, so switching cameras never leaves two
        ' sources on a job.
        CameraPopup.IsOpen = False
        StopJob()

        Dim video As EncoderDevice = Nothing

        GetSelectedVideoDevices(video)

        If video Is Nothing Then
            Exit Sub
        End If

        'Let's define our live job.
        If _job IsNot Nothing Then _job.Dispose()
        ' The old job is disposed and a new one created each time a camera starts.
        _job = New LiveJob()

        ' create the live device source from your live job.
        If video IsNot Nothing Then
            Try
                'add a device from our live job.
                _deviceSource = _job.AddDeviceSource(video, Nothing)
                ' Asks the device for the format closest to 640x480 at 15 frames per second; the
                ' size it actually delivers is read back from the snapshot below.
                _deviceSource.PickBestVideoFormat(New Size(640, 480), 15)

                'To set up the preview and get the frame rate
                'we take a snapshot of the device source.
                Dim snapshot As SourceProperties = _deviceSource.SourcePropertiesSnapshot()
                ' Without source properties the preview is not set up and the popup stays closed.
                If snapshot Is Nothing Then
                    Exit Sub
                End If

                'Set the output size to the size of the device's snapshot.
                _job.OutputFormat.VideoProfile.Size = New Size(snapshot.Size.Width, snapshot.Size.Height)

                'The preview window is where Expression Encoder will show
                'the contents of the video source. 
                _deviceSource.PreviewWindow = New PreviewWindow(New HandleRef(panelVideoPreview, panelVideoPreview.Handle))

                'Activate the video source.
                _job.ActivateSource(_deviceSource)
                ' The popup is opened only after the source is active, so a failure leaves it
                ' closed and Start usable again.
                CameraPopup.IsOpen = True
            Catch ex As Exception
                Dim errorMessage As String = ex.Message
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Start Camera", Environment.NewLine, ex.ToString, ex.StackTrace))
                ' The raw exception message is shown to the user; the full details go to the log.
                HelperFunctions.DisplayErrorMessage(errorMessage, ResourceTools.LocalizationExtension.GetResource("StartCamera", Nothing))
            End Try

        End If


    End Sub

#Region "IDISPOSABLE"

    ''' <summary>
    ''' Set at the end of every Dispose(Boolean) call so that later calls skip the cleanup.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The image is cleared before the editor reference is dropped, and the encoder job
                ' is disposed here rather than in StopJob.
                Me.TelerikImageEditorUI.Image = Nothing
                Me.TelerikImageEditorUI = Nothing
                If _job IsNot Nothing Then
                    _job.Dispose()
                    _job = Nothing
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)

        ' A full garbage collection is forced after each Dispose, which runs on every Unloaded.
        System.GC.Collect()

    End Sub

#End Region
#End Region

End Class
