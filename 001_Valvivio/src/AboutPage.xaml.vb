' Shows the about page: the constructor fills the application and database version labels and
' picks a logo by license, the Loaded handler sets the database warning and server label, and a
' filter keeps only registered licenses in a list.
Imports Telerik.Windows.Controls

Public Class AboutPage
    Inherits Page

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Version.Content = String.Format(Utils.GetResource("Version"), FileAttributes.AssemblyVersion)
        Dim dbm As New DatabaseMaintenance
        DBVersion.Text = dbm.DatabaseVersion()

        Dim imageSourceConverter = New ImageSourceConverter()
        ' The enterprise logo is shown only when the base class library license is held; otherwise
        ' the standard logo resource is converted.
        If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.BaseClassLibrary) Then
            ValvivioLogo.Source = imageSourceConverter.Convert(ResourceTools.LocalizationExtension.GetResource("ValvivioEnterpriseLogo", Nothing), GetType(System.Windows.Controls.Image), "", System.Threading.Thread.CurrentThread.CurrentUICulture)
        Else
            ValvivioLogo.Source = imageSourceConverter.Convert(ResourceTools.LocalizationExtension.GetResource("ValvivioLogo", Nothing), GetType(System.Windows.Controls.Image), "", System.Threading.Thread.CurrentThread.CurrentUICulture)
        End If

    End Sub

    Private Sub CollectionViewSource_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        Dim tempRef As Object
        Dim item As License
        tempRef = e.Item
        ' DirectCast assumes every filtered item is a License, so an item of another type throws
        ' instead of being rejected.
        item = DirectCast(tempRef, License)
        If item.IsRegistered Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If

    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click
        ' The page must be the direct content of a ValvivioDialogWindow.
        Dim parentDialog As ValvivioDialogWindow = TryCast(Parent, ValvivioDialogWindow)
        parentDialog.Close()
    End Sub

    Private Sub AboutPage_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim baseClassOutOfDate As Boolean? = DatabaseMaintenance.BaseClassLibraryIsOutOfDate()
        ' The warning is hidden only for a definite False; a True result or no value (Nothing)
        ' both leave it visible.
        If baseClassOutOfDate.HasValue AndAlso (Not baseClassOutOfDate.Value) Then
            DBNewerThanClient.Visibility = Visibility.Collapsed
        Else
            DBNewerThanClient.Visibility = Visibility.Visible
        End If

        DBLocation.Content = String.Format(ResourceTools.LocalizationExtension.GetResource("DatabaseServer", Nothing), DatabaseMaintenance.DatabaseLocation())
    End Sub

End Class
