' Gives the main window its forced working sites control and keeps the site banner in step with
' the signed-in principal's working sites. The control is created once, given a reference to this
' window and then asked to check the login. Choosing forced sites resets navigation, rebuilds the
' banner and refreshes the working sites manager.
Imports System.Threading

Partial Class MainWindow
    Inherits System.Windows.Window

    Private WithEvents _forceWorkingSites As ForcedWorkingSites
    Private ReadOnly Property forceWorkingSites As ForcedWorkingSites
        Get
            ' Every read runs the setup, so a caller always receives an instance that has been
            ' created and had its login check run.
            SetupForceWorkingSites()
            Return _forceWorkingSites
        End Get
    End Property

    Private Sub SetupForceWorkingSites()
        If _forceWorkingSites Is Nothing Then
            _forceWorkingSites = New ForcedWorkingSites
            ' The window reference is assigned before CheckUserLoggedIn, so that call already runs
            ' with the reference in place.
            _forceWorkingSites.MainWindowReference = Me
            _forceWorkingSites.CheckUserLoggedIn()
        End If
    End Sub

    Private Sub ForcedWorkingSitesSelected()
        ClearHistory()
        NavigateHome()
        RefreshBannerText()
        ' Working options are reset before the view is refreshed, so the refresh draws from the
        ' reset options.
        CurrentWorkingSitesManager.ResetWorkingOptions()
        CurrentWorkingSitesManager.RefreshView()
    End Sub

    Private Sub RefreshViewManageWorkingSitesSelected()
        CurrentWorkingSitesManager.ResetWorkingOptions()
        CurrentWorkingSitesManager.RefreshView()
    End Sub

    Private Sub RefreshBannerText()
        Dim bannerText As Text.StringBuilder = New Text.StringBuilder
        ' Sites are listed only when settings exist, the principal is a ValvivioPrincipal, CMAC
        ' features and forced working sites are on, the user may work with several sites but not
        ' all of them, and the license check passes.
        If ApplicationSettings.AppSettings IsNot Nothing AndAlso TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites AndAlso
            DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CanWorkWithMultipleSites AndAlso Not DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.IsWorkingWithAllSites AndAlso
            SoftwareRegistration.IsCYVORIALicense Then
            For Each currentSite As Site In DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                bannerText.Append("  ")
                bannerText.Append(currentSite.ToString)
                bannerText.Append("  |")
            Next
        End If
        ' Each site appends "  name  |", and removing the last three characters drops the trailing
        ' "  |". For example, sites A and B give "  A  |  B". An empty builder, including when no
        ' sites are listed, collapses the panel and clears the details list.
        If bannerText.Length > 0 Then
            bannerText.Remove(bannerText.Length - 3, 3)
            CurrentSitesInfo.Visibility = Windows.Visibility.Visible
            CurrentSiteDetails.ItemsSource = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
        Else
            CurrentSitesInfo.Visibility = Windows.Visibility.Collapsed
            CurrentSiteDetails.ItemsSource = Nothing
        End If
        CurrentSitesText.Text = bannerText.ToString
        CurrentSitesText.ToolTip = bannerText.ToString
    End Sub

End Class
