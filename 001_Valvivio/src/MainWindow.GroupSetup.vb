' Creates the group setup page on first read and reuses it afterwards.
Partial Class MainWindow

    Private ReadOnly Property groupSetup As GroupSetup
        Get
            If _groupSetup Is Nothing Then
                _groupSetup = New GroupSetup
            End If
            Return _groupSetup
        End Get
    End Property
End Class
