' Creates the site setup report on first read and returns the cached report afterwards. The
' WithEvents field lets Handles clauses bind to its events.
Imports Telerik.Windows.Controls
Partial Class MainWindow
#Region " Site Setup Reports"
    Private WithEvents _siteSetupReport As SiteSetupReport
    Private ReadOnly Property siteSetupReport As SiteSetupReport
        Get
            If _siteSetupReport Is Nothing Then
                _siteSetupReport = New SiteSetupReport
            End If
            Return _siteSetupReport
        End Get
    End Property
#End Region
End Class
