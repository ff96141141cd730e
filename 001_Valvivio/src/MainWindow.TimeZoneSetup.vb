' Creates the time zone setup page once. Its search and details events switch the window between
' refresh-only controls and update controls.
Partial Public Class MainWindow


#Region "Time Zones"
    Private ReadOnly Property timeZoneSetup As TimeZoneSetup
        Get
            If _timeZoneSetup Is Nothing Then
                _timeZoneSetup = New TimeZoneSetup
                AddHandler _timeZoneSetup.SearchDisplayed, AddressOf ShowRefreshControlOnly
                AddHandler _timeZoneSetup.DetailsDisplayed, AddressOf ShowUpdateControls
            End If
            Return _timeZoneSetup
        End Get
    End Property

   
#End Region


End Class
