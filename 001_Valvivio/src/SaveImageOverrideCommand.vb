' Handles the editor's save command without writing a file. It exports the current image to bytes
' in the format named by ImageEditorUI.ImageExtension, can shrink them, and passes them to
' ImageSaved subscribers. ExecuteOverride calls ConvertImage first, and a Nothing result ends the
' command because ConvertImage has already shown an error. A successful export clears the editor's
' image before the event fires.
Imports Telerik.Windows.Media.Imaging.ImageEditorCommands
Imports Telerik.Windows.Drawing
Imports Telerik.Windows.Controls.ImageEditor
Imports Telerik.Windows.Media.Imaging
Imports Telerik.Windows.Media.Imaging.FormatProviders
Imports System.Windows
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

Friend Class SaveImageOverrideCommand
Inherits ImageEditorCommandBase
    ' ReSharper disable once EventNeverSubscribedTo.Global
    Public Event ImageSaved As EventHandler(Of ImageSavedEventArgs)
    Protected Overrides Sub ExecuteOverride(parameter As Object)
        Dim resultStream As Byte() = ConvertImage()
        If resultStream Is Nothing Then Exit Sub
        Dim saveImageExtension As ImageExtension = CType(-1, ImageExtension)
        System.Enum.TryParse(Of ImageExtension)(ImageEditorUI.ImageExtension, saveImageExtension)
        Dim savingFormat As System.Drawing.Imaging.ImageFormat = ValvivioImage.GetImageFormat(saveImageExtension)

        ' Both settings count in units of 256 KB. For example, a setting of 8 gives 8 * 256 * 1024
        ' = 2,097,152 bytes.
        Dim MaxPhotoSize As Integer = ApplicationSettings.AppSettings.ReducePhotosOverSize * 256 * 1024
        Dim ReduceAmmount As Integer = ApplicationSettings.AppSettings.ReducePhotosToSize * 256 * 1024
        ' A reduction is offered only when the export is over the limit and both settings are
        ' positive. A zero setting turns the check off.
        If resultStream.Length > MaxPhotoSize And MaxPhotoSize > 0 And ReduceAmmount > 0 Then
            Dim msgResult As MessageBoxResult = MessageBox.Show(CStr(LocalizationExtension.GetResource("ImageSizeWarning", Nothing)), CStr(LocalizationExtension.GetResource("ImageEditor", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.Yes)
            If msgResult = MessageBoxResult.Yes Then
                ' On Yes, the bytes are replaced by ResizeImage output aimed at ReduceAmmount, in
                ' the format matching the parsed extension.
                resultStream = ValvivioImage.ResizeImage(resultStream, ReduceAmmount, savingFormat)
            End If
        End If
        RaiseEvent ImageSaved(Me, New ImageSavedEventArgs(resultStream, saveImageExtension))
        resultStream = Nothing
    End Sub

    Public Function ConvertImage() As Byte()
        Try
            Dim result = New RadBitmap(Owner.Image)
            ' A missing extension becomes png and is written back to ImageEditorUI.
            ' ExecuteOverride parses it after this call, so the event reports png as well.
            If ImageEditorUI.ImageExtension Is Nothing Then ImageEditorUI.ImageExtension = "png"
            Dim imageFormatProvider As IImageFormatProvider = ImageFormatProviderManager.GetFormatProviderByExtension(ImageEditorUI.ImageExtension)
            Dim exported As Byte() = imageFormatProvider.Export(result)
            ' The editor is cleared after export, so it keeps the image when the export throws.
            Owner.Image = Nothing
            Return exported
        Catch ex As Exception
            HelperFunctions.DisplayErrorMessage(Telerik.Windows.Controls.LocalizationManager.GetString("ImageEditor_TheFileCannotBeOpened") + "XX", CStr(LocalizationExtension.GetResource("ImageEditor", Nothing)))
            Return Nothing
        End Try
    End Function

    Public Sub New(owner As Telerik.Windows.Controls.RadImageEditor)
        MyBase.New(owner)
    End Sub

End Class
