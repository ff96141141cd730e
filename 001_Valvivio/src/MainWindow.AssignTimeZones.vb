' Creates the site time zone assignment control on first read of assignTimeZones and returns that
' one instance afterwards.
Partial Class MainWindow
#Region " SITE TIMEZONE CONTROLS"
    Private ReadOnly Property assignTimeZones As AssignTimeZones
        Get
            If _assignTimeZones Is Nothing Then
                _assignTimeZones = New AssignTimeZones
            End If
            Return _assignTimeZones
        End Get
    End Property


#End Region
End Class
