' Code-behind for a settings view that plays, stops and replaces the file of a Sound held as its
' data context, and keeps the Stop and Edit buttons in step with playback. Handlers on the Sound
' events are attached when the context becomes a Sound or the view loads, and detached on unload
' or before each reattach.
Imports System.Windows
Imports Valvivio.ResourceTools

Class SoundSettings

    Private Sub PlayButton_Click(sender As Object, e As RoutedEventArgs) Handles PlayButton.Click
        ' The check is on the exact type, so a subclass of Sound is ignored here and in the other
        ' handlers.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(Sound) Then
            Try
                CType(Me.DataContext, Sound).Play()
                ' Buttons change only after Play returns without throwing, so a failed play leaves
                ' them as they were.
                StopButton.Visibility = Windows.Visibility.Visible
                EditButton.IsEnabled = False
            Catch ex As InvalidOperationException
                Dim message As String
                Dim caption As String = CStr(LocalizationExtension.GetResource("PlaySound", Nothing))
                message = CStr(LocalizationExtension.GetResource("SupportedSoundFiles", Nothing))
                MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub StopButton_Click(sender As Object, e As RoutedEventArgs) Handles StopButton.Click
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(Sound) Then
            CType(Me.DataContext, Sound).Stop()
        End If
    End Sub

    Private Sub EditButton_Click(sender As Object, e As RoutedEventArgs) Handles EditButton.Click
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(Sound) Then
            Dim dlg As New Microsoft.Win32.OpenFileDialog()
            dlg.DefaultExt = ".wav"
            dlg.Filter = "Alarm Files (*.wav)|*.wav"
            dlg.FilterIndex = 0
            dlg.Multiselect = False

            If dlg.ShowDialog() Then
                Dim filename As String
                ' With Multiselect off, this loop loads at most one file.
                For Each filename In dlg.FileNames
                    CType(Me.DataContext, Sound).LoadSound(filename)
                Next
            End If
        End If
    End Sub

    Private Sub SoundSettings_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Removing first keeps repeated calls from Loaded and context changes from stacking
        ' duplicate subscriptions; removing a handler that isn't attached has no effect.
        RemoveHandler Sound.SoundStopped, AddressOf SoundStopped
        RemoveHandler Sound.SoundStarted, AddressOf SoundStopped
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(Sound) Then
            AddHandler Sound.SoundStopped, AddressOf SoundStopped
            AddHandler Sound.SoundStarted, AddressOf SoundStopped
        End If
    End Sub

    Private Sub SoundSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Attaches again after an unload, as the data context may not change on the way back.
        SoundSettings_DataContextChanged(Me, Nothing)
    End Sub

    Private Sub SoundSettings_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler Sound.SoundStopped, AddressOf SoundStopped
        RemoveHandler Sound.SoundStarted, AddressOf SoundStopped
    End Sub

    ''' <summary>
    ''' Bound to both the stopped and started events, it hides Stop and re-enables Edit.
    ''' </summary>
    Private Sub SoundStopped()
        StopButton.Visibility = Windows.Visibility.Hidden
        EditButton.IsEnabled = True
    End Sub
End Class
