' Creates the scheduled task setup page once and reuses it. The page's search and details events
' toggle the window's refresh and update controls.
Partial Public Class MainWindow
#Region " Scheduled Task Editors"
    Private WithEvents _scheduledTaskSetup As ScheduledTaskSetup
    Private ReadOnly Property scheduledTaskSetup As ScheduledTaskSetup
        Get
            If _scheduledTaskSetup Is Nothing Then
                _scheduledTaskSetup = New ScheduledTaskSetup
                ' Wired only at creation, so these handlers are never added twice. A search view
                ' shows refresh only, and a details view shows update controls.
                AddHandler _scheduledTaskSetup.SearchDisplayed, AddressOf ShowRefreshControlOnly
                AddHandler _scheduledTaskSetup.DetailsDisplayed, AddressOf ShowUpdateControls
            End If
            Return _scheduledTaskSetup
        End Get
    End Property


#End Region

End Class
