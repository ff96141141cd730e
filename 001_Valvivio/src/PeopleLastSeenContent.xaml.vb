''' <summary>
''' Passes the look-back day count picked in the combo box to the PeopleLastSeenStatusViewModel held
''' as DataContext.
''' </summary>
Public Class PeopleLastSeenContent

    Private Sub LookBackDaysComboBox_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles LookBackDaysComboBox.SelectionChanged
        Dim VM As PeopleLastSeenStatusViewModel = Me.DataContext
        VM.SelectedLookBackDays = sender.SelectedItem
    End Sub

End Class
