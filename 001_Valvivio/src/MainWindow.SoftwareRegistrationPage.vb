' Creates the software registration page once, and subscribes SoftwareWasRegistered to its
' SoftwareRegistered event so the window can react to a completed registration.
Partial Class MainWindow

#Region "Registration"

    Private WithEvents _softwareRegistrationPage As SoftwareRegistrationPage
    Private ReadOnly Property softwareRegistrationPage As SoftwareRegistrationPage
        Get
            If _softwareRegistrationPage Is Nothing Then
                _softwareRegistrationPage = New SoftwareRegistrationPage
                ' The handler is added only when the page is created, so repeated reads never
                ' subscribe it twice.
                AddHandler _softwareRegistrationPage.SoftwareRegistered, AddressOf SoftwareWasRegistered
            End If
            Return _softwareRegistrationPage
        End Get
    End Property

#End Region


End Class
