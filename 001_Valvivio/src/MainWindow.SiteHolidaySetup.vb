' Creates the site holiday editor on first read of siteHolidaySetup and returns that instance
' afterwards.
Partial Public Class MainWindow


#Region " Holiday Editor"
    Private ReadOnly Property siteHolidaySetup As SiteHolidaySetup
        Get
            If _siteHolidaySetup Is Nothing Then
                _siteHolidaySetup = New SiteHolidaySetup
            End If
            Return _siteHolidaySetup
        End Get
    End Property
#End Region

End Class
