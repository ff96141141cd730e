' The code-behind edits an email action whose DataContext is an EmailAction. It keeps that
' action's recipient list at no more than six people and ties the "during time zone" check box to
' the chosen time zone. A popup picker lists people held by the current principal through a shared
' RadDataFilter. The filter's source excludes people already shown when the popup list loads. Its
' descriptors combine one name-contains match, replaced on each keystroke, with one not-equal
' exclusion per person added during that popup session. Each load of the popup list clears those
' descriptors and rebuilds the source.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Data
' Threading.Thread below is System.Threading's; the System.Windows import would otherwise give System.Windows.Threading.
Imports Threading = System.Threading

Public Class EmailActionSetup

    ''' <summary>
    ''' Source is set in AddPeopleItemsControl_Loaded; descriptors are edited by
    ''' PersonTextBox_TextChanged and AddPersonButton_Click.
    ''' </summary>
    Private PeopleFilter As New Telerik.Windows.Controls.RadDataFilter

#Region "Button Clicks"

    Private Sub DeletePersonButton_Click(sender As Object, e As RoutedEventArgs)
        ' sender is typed Object, so its DataContext, the row's Person, is resolved late-bound;
        ' removal happens only after the user confirms.
        If HelperFunctions.ConfirmDeleteType(CType(sender.DataContext, Person).Name, CStr(ResourceTools.LocalizationExtension.GetResource("EventSetup", Nothing))) Then
            DirectCast(DataContext, EmailAction).People.Remove(CType(sender.DataContext, Person))
        End If
    End Sub

    Private Sub ShowAddPeoplePopUp_Click(sender As Object, e As RoutedEventArgs) Handles ShowAddPeoplePopUp.Click
        ' Six is the cap, tested with equality here and in AddPersonButton_Click; if People is
        ' Nothing the popup still toggles.
        If DirectCast(DataContext, EmailAction).People IsNot Nothing AndAlso DirectCast(DataContext, EmailAction).People.Count = 6 Then
            Dim MaxPeopleMessage As String = String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("EmailActionMaxPeopleError", Nothing)), 6)
            MessageBox.Show(MaxPeopleMessage, CStr(ResourceTools.LocalizationExtension.GetResource("EmailAction", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Else
            ' Toggling means a second click on the same button closes the popup.
            AddPeoplePopup.IsOpen = Not AddPeoplePopup.IsOpen
        End If

    End Sub

#End Region

#Region "AddPeoplePopup"

    Private Sub AddPeopleItemsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles AddPeopleItemsControl.Loaded
        Dim control As ItemsControl = TryCast(sender, ItemsControl)

        Dim allPeople = (DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)).People

        ' People already in PeopleItemsControl's items are left out, matched with Contains.
        PeopleFilter.Source = From x In allPeople Where Not PeopleItemsControl.Items.Contains(x)

        ' Drops the name match and the per-person exclusions left from an earlier session, since
        ' the new source already excludes existing recipients.
        PeopleFilter.FilterDescriptors.Clear()

        control.ItemsSource = PeopleFilter.FilteredSource
    End Sub

    Private Sub CloseAddPeoplePopUp_Click(sender As Object, e As RoutedEventArgs) Handles CloseAddPeoplePopUp.Click
        AddPeoplePopup.IsOpen = False
    End Sub

    Private Sub PersonTextBox_Loaded(sender As Object, e As RoutedEventArgs) Handles PersonTextBox.Loaded
        ' Clearing non-empty text raises TextChanged, which resets the name match to an empty
        ' search.
        DirectCast(sender, TextBox).Clear()
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        ' Re-reads each IsEnabled binding from its source so the panels' enabled state matches
        ' current values.
        Me.LeftDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        Me.ShowAddPeoplePopUp.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        Me.PeopleItemsControl.GetBindingExpression(IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub PersonTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles PersonTextBox.TextChanged
        ' ToList snapshots the matches so the descriptor collection is not changed while it is
        ' being enumerated.
        For Each nameDescriptor In PeopleFilter.FilterDescriptors.OfType(Of FilterDescriptor)().Where(Function(f) f.Operator = FilterOperator.Contains).ToList()
            PeopleFilter.FilterDescriptors.Remove(nameDescriptor)
        Next
        ' Replaces the name match, keeping the per-person exclusions added when a person is
        ' added.
        PeopleFilter.FilterDescriptors.Add(New FilterDescriptor("Name", FilterOperator.Contains, DirectCast(e.OriginalSource, TextBox).Text))
    End Sub

    Private Sub AddPersonButton_Click(sender As Object, e As RoutedEventArgs)
        If DirectCast(DataContext, EmailAction).People IsNot Nothing Then
            If DirectCast(DataContext, EmailAction).People.Count = 6 Then
                MessageBox.Show(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("EmailActionMaxPeopleError", Nothing)), 6), CStr(ResourceTools.LocalizationExtension.GetResource("EmailAction", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                DirectCast(DataContext, EmailAction).People.Add(CType(e.OriginalSource.DataContext, Person))
                ' Hides the added person from the picker without rebuilding Source. Example:
                ' adding Ann adds Name <> "Ann", and typing "an" afterwards keeps that descriptor
                ' and adds Name contains "an".
                PeopleFilter.FilterDescriptors.Add(New FilterDescriptor("Name", FilterOperator.IsNotEqualTo, DirectCast(e.OriginalSource.DataContext, Person).Name))
            End If
        End If

    End Sub


#End Region

#Region "Timezone ComboBox"

    Private Sub TimeZoneComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TimeZoneComboBox.SelectionChanged
        If TimeZoneComboBox.SelectedItem IsNot Nothing Then

            ' SelectedItem is read late-bound; if its TimeZone member is not a TimeZone, TryCast
            ' gives Nothing and the check box is left as it is.
            Dim newTimezone As TimeZone = TryCast(TimeZoneComboBox.SelectedItem.TimeZone, TimeZone)

            If newTimezone IsNot Nothing Then

                ' The all-day zone forces the check box on and locks it; any other zone unlocks it
                ' but keeps its current value.
                If Equals(newTimezone.ID, TimeZone.AllDay.ID) Then
                    If Not DuringTimeZoneCheckBox.IsChecked Then
                        DuringTimeZoneCheckBox.IsChecked = True
                    End If
                    DuringTimeZoneCheckBox.IsEnabled = False
                Else
                    DuringTimeZoneCheckBox.IsEnabled = True
                End If

            End If

        End If
    End Sub

#End Region

End Class
