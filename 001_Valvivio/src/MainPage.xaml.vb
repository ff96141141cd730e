' Switches the page between standard and enterprise branding, based on the Enterprise license and
' the stored custom logo. CheckCustomLogo chooses the mode on page load and whenever
' ApplicationSettings raises CustomLogoModified. The ShowCustomLogo setter then swaps the logo
' images and resizes BufferRow.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.ComponentModel
Imports System.Drawing
' Threading.Thread below is System.Threading's; the System.Windows import would otherwise give System.Windows.Threading.
Imports Threading = System.Threading

Public Partial Class MainPage

    Private _showCustomLogo As Object
    Public Property ShowCustomLogo As Boolean

        Set(value As Boolean)

            ' All layout work happens in the setter, so assigning the same value again still
            ' reloads the images.
            _showCustomLogo = value
            Dim imgConv As New ImageSourceConverter
            Dim entConv As New EnterpriseLogoImageConverter

            ' False shows the standard logo above a 150 spacer. True with a stored image shows
            ' both logos and collapses the spacer to 0. True without an image shows only the
            ' enterprise logo and keeps the 150 spacer.
            If value = False Then
                BufferRow.Height = New GridLength(150)
                ValvivioLogo.Source = imgConv.Convert(ResourceTools.LocalizationExtension.GetResource("ValvivioLogo", Nothing), GetType(System.Drawing.Image), String.Empty, Threading.Thread.CurrentThread.CurrentUICulture)
                EnterpriseLogo.Source = Nothing
            ElseIf value = True And AuroraCustomLogo IsNot Nothing Then
                BufferRow.Height = New GridLength(0)
                ValvivioLogo.Source = imgConv.Convert(ResourceTools.LocalizationExtension.GetResource("ValvivioEnterpriseLogo", Nothing), GetType(System.Drawing.Image), String.Empty, Threading.Thread.CurrentThread.CurrentUICulture)
                EnterpriseLogo.Source = entConv.Convert(AuroraCustomLogo, GetType(System.Drawing.Image), String.Empty, Threading.Thread.CurrentThread.CurrentUICulture)
            ElseIf value = True And AuroraCustomLogo Is Nothing Then
                BufferRow.Height = New GridLength(150)
                ValvivioLogo.Source = imgConv.Convert(ResourceTools.LocalizationExtension.GetResource("ValvivioEnterpriseLogo", Nothing), GetType(System.Drawing.Image), String.Empty, Threading.Thread.CurrentThread.CurrentUICulture)
                EnterpriseLogo.Source = Nothing
            End If

        End Set
        Get
            Return _showCustomLogo
        End Get

    End Property


    ''' <summary>
    ''' Nothing here means no custom image is stored.
    ''' </summary>
    Public ReadOnly Property AuroraCustomLogo() As Byte()
        Get
            Return ApplicationSettings.AuroraCustomLogo
        End Get
    End Property


    Public Sub New()
        InitializeComponent()
        ' A newly stored or removed image appears without reloading the page.
        AddHandler ApplicationSettings.CustomLogoModified, AddressOf CheckCustomLogo
    End Sub

    Private Sub CheckCustomLogo()
        ' Without an Enterprise license, the standard logo shows even when a custom image exists.
        If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.Enterprise) Then
            ShowCustomLogo = True
        Else
            ShowCustomLogo = False
        End If
    End Sub

    Private Sub DemoGrid_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DemoGrid.Loaded
        If SoftwareRegistration.DealerDemoLicense Then
            DemoGrid.Visibility = Windows.Visibility.Visible
        Else
            ' Hidden keeps the grid's layout space, unlike Collapsed.
            DemoGrid.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub Page_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        CheckCustomLogo()
    End Sub

End Class
