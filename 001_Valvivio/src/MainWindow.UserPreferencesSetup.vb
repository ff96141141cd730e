' Creates the user preferences page on first read and reuses it afterwards. Its WithEvents field
' lets Handles clauses bind to the page's events.
Partial Class MainWindow

#Region "System Preferences"
    Private WithEvents _userPreferencePage As UserPreferencesSetup
    Private ReadOnly Property userPreferencePage As UserPreferencesSetup
        Get
            If _userPreferencePage Is Nothing Then
                _userPreferencePage = New UserPreferencesSetup

            End If
            Return _userPreferencePage
        End Get
    End Property
#End Region

End Class
