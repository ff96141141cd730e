Imports System.Globalization
Imports System.IO
Imports System.Threading

''' <summary>
''' Shows a person's photo: the image's stored bytes as a bitmap, or nothing without an image.
''' </summary>
Public Class PersonBitmapImageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim photo As ValvivioImage = TryCast(value, ValvivioImage)
        If photo Is Nothing OrElse photo.Image Is Nothing OrElse photo.Image.Length = 0 Then Return Nothing

        Dim bitmap As New BitmapImage
        Using stream As New MemoryStream(photo.Image)
            bitmap.BeginInit()
            bitmap.CacheOption = BitmapCacheOption.OnLoad
            bitmap.StreamSource = stream
            bitmap.EndInit()
        End Using
        Return bitmap
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class

''' <summary>
''' Shows the mobile credential file controls for a MobileBLE credential that has no registration
''' key yet; with the parameter "Invert", shows the card number controls in every other case.
''' </summary>
Public Class MobileBLEPendingToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim credential As Credential = TryCast(value, Credential)
        Dim pending As Boolean = credential IsNot Nothing AndAlso credential.Type = Enums.CredentialType.MobileBLE AndAlso String.IsNullOrEmpty(credential.RegistrationKey)
        If String.Equals(CStr(parameter), "Invert") Then pending = Not pending
        Return If(pending, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class

''' <summary>
''' True when a person is enrolled in every site the current user works with, or a user account is
''' assigned to every site the current user is enrolled in.
''' </summary>
Public Class EnrolledInAllSitesConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal Is Nothing Then Return False
        Dim person As Person = TryCast(value, Person)
        If person IsNot Nothing Then Return principal.Sites.All(Function(site) person.HasSettingsForSite(site))
        Dim account As ValvivioPrincipal = TryCast(value, ValvivioPrincipal)
        If account IsNot Nothing Then Return principal.EnrolledSites.All(Function(site) account.EnrolledSites.Contains(site))
        Return False
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class
