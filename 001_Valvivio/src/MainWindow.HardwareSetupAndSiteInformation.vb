' Lazily creates the hardware setup page and the site information page. The hardware page's
' display events switch the window between refresh-only and update controls.
Partial Public Class MainWindow
#Region " Sites"


    Private ReadOnly Property hardwareSetup As HardwareSetup
        Get
            If _hardwareSetup Is Nothing Then
                _hardwareSetup = New HardwareSetup
                ' Handlers are attached only when the instance is created, so each event is wired
                ' once however often the property is read.
                AddHandler _hardwareSetup.SearchDisplayed, AddressOf ShowRefreshControlOnly
                AddHandler _hardwareSetup.DetailsDisplayed, AddressOf ShowUpdateControls
            End If
            Return _hardwareSetup
        End Get
    End Property

    ''' <summary>
    ''' Friend scope makes this page readable from elsewhere in the assembly, not only from
    ''' MainWindow.
    ''' </summary>
    Friend ReadOnly Property siteInformation As SiteInformation
        Get
            If _siteInformation Is Nothing Then
                _siteInformation = New SiteInformation
            End If
            Return _siteInformation
        End Get
    End Property


#End Region

End Class
