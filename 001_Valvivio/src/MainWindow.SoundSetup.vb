' Creates the sound setup page on first read of soundSetup and reuses it afterwards.
Partial Class MainWindow

#Region " Access Level Editors"
    Private ReadOnly Property soundSetup As SoundSetup
        Get
            If _soundSetup Is Nothing Then
                _soundSetup = New SoundSetup
            End If
            Return _soundSetup
        End Get
    End Property
#End Region
End Class
