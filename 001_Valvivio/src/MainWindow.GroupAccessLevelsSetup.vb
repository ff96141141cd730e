Imports Telerik.Windows.Data

Partial Public Class MainWindow


#Region "Access Level Editors"
    Private WithEvents _groupAccessSetup As GroupAccessLevelsSetup
    Private ReadOnly Property groupAccessSetup As GroupAccessLevelsSetup
        Get
            If _groupAccessSetup Is Nothing Then
                _groupAccessSetup = New GroupAccessLevelsSetup
                ' Needs a ValvivioPrincipal on the thread at first read. AdvancedView is set only
                ' at creation, so later preference changes don't reach an existing instance.
                _groupAccessSetup.AdvancedView = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.UseAdvancedSearch
            End If
            Return _groupAccessSetup
        End Get
    End Property

#End Region


End Class
