Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports Valvivio.ResourceTools

''' <summary>
''' Escalation screen: the DataContext is an Escalation whose Parent is a TransactionSettings,
''' whose Parent in turn is the Site.
''' </summary>
Public Class EscalationSetup
    ''' <summary>
    ''' Shared by the add popup's list and its search box; FilteredSource feeds the list, so
    ''' every descriptor added here narrows what can be added.
    ''' </summary>
    Dim AuxiliaryOutputsFilter As New RadDataFilter

    Private Sub EscalationSetup_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Pulls the CanEditEventSettings role result into RootGrid.IsEnabled again once the
    ''' control is loaded.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        RootGrid.GetBindingExpression(Grid.IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub DeleteAuxiliaryOutputButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If HelperFunctions.ConfirmDeleteType(CType(sender.DataContext, AuxiliaryOutput).Name, CStr(LocalizationExtension.GetResource("EventSetup", Nothing))) Then
            CType(Me.DataContext, Escalation).AuxiliaryOutputs.Remove(sender.DataContext)
        End If
    End Sub

    Private Sub ShowAddAuxiliaryOutputsPopUp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ShowAddAuxiliaryOutputsPopUp.Click
        'Toggle the visibility of the Popup containing the available auxiliary outputs that can be added
        AddAuxiliaryOutputsPopup.IsOpen = Not AddAuxiliaryOutputsPopup.IsOpen
    End Sub

    Private Sub AddAuxiliaryOutputsItemsControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AddAuxiliaryOutputsItemsControl.Loaded
        'Get a list of all the auxiliary outputs on the site

        Dim outputsItemsControl = TryCast(sender, ItemsControl)

        ' Both casts throw if the Escalation is not under a TransactionSettings whose Parent
        ' is a Site.
        Dim currentSite As Site = CType(CType(Me.DataContext, Escalation).Parent, TransactionSettings).Parent
        ' The outputs are collected from each panel instead of from the site.  This supports multiple panels having outputs with the same address.
        ' Basically, they would all appear in the list for escalation setup.

        ' **Begin output collection of all panels**
        Dim listOfAuxiliaryOutputs As New ObservableCollection(Of AuxiliaryOutput)
        ' Only ACU panels contribute outputs; other panel types are skipped.
        Dim acuDevices = From p In currentSite.Panels Where TypeOf p Is ACU Select CType(p, ACU)

        If acuDevices IsNot Nothing Then
            For Each acuDevice In acuDevices
                If acuDevice.AuxiliaryOutputs IsNot Nothing Then
                    For Each auxOutput In acuDevice.AuxiliaryOutputs
                        listOfAuxiliaryOutputs.Add(auxOutput)
                    Next
                End If
            Next
        End If
        ' **End of output collection of all panels**

        'Bind the list of auxiliary outputs to the ItemSource to be displayed to the user for selection
        AuxiliaryOutputsFilter.Source = listOfAuxiliaryOutputs.Where(Function(x) Not AuxiliaryOutputsItemsControl.Items.Contains(x))
        ' Drops the search and name exclusions left from an earlier open; outputs already
        ' added are excluded by the Where above instead.
        AuxiliaryOutputsFilter.FilterDescriptors.Clear()
        outputsItemsControl.ItemsSource = AuxiliaryOutputsFilter.FilteredSource
    End Sub

    Private Sub CloseAddAuxiliaryOutputsPopUp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CloseAddAuxiliaryOutputsPopUp.Click
        AddAuxiliaryOutputsPopup.IsOpen = False
    End Sub

    Private Sub AuxiliaryOutputTextBox_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AuxiliaryOutputTextBox.Loaded
        CType(sender, TextBox).Clear()
    End Sub

    Private Sub AuxiliaryOutputTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles AuxiliaryOutputTextBox.TextChanged
        AuxiliaryOutputsFilter.FilterDescriptors.Clear()
        ' Replaces every descriptor, including the name exclusions added by
        ' AddAuxiliaryOutputButton_Click, with one Name match on the current text.
        AuxiliaryOutputsFilter.FilterDescriptors.Add(New FilterDescriptor("Name", FilterOperator.Contains, CType(e.OriginalSource, TextBox).Text))
    End Sub

    Private Sub AddAuxiliaryOutputButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        'Add the selected auxiliary output to the list
        Dim selectedOutputToAdd As AuxiliaryOutput = e.OriginalSource.DataContext
        CType(Me.DataContext, Escalation).AuxiliaryOutputs.Add(selectedOutputToAdd)
        ' Exclusion is by Name, so every output sharing that name, such as one on another
        ' panel, also leaves the list.
        AuxiliaryOutputsFilter.FilterDescriptors.Add(New FilterDescriptor("Name", FilterOperator.IsNotEqualTo, selectedOutputToAdd.Name))
    End Sub

    Private Sub TimeZoneComboBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles TimeZoneComboBox.SelectionChanged
        If Me.TimeZoneComboBox.SelectedItem IsNot Nothing Then
            Dim SelectedTimeZone As TimeZone = TryCast(Me.TimeZoneComboBox.SelectedItem.TimeZone, TimeZone)
            If SelectedTimeZone IsNot Nothing Then
                If SelectedTimeZone.ID = TimeZone.AllDay.ID Then
                    ' A Nothing IsChecked compares to Nothing, which If treats as False, so
                    ' only an explicit False is changed here.
                    If DuringTimeZoneCheckBox.IsChecked = Not True Then
                        DuringTimeZoneCheckBox.IsChecked = True
                    End If
                    ' All Day always applies, so the box stays checked and locked.
                    DuringTimeZoneCheckBox.IsEnabled = False
                ElseIf CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-EventSettings") Then
                    DuringTimeZoneCheckBox.IsEnabled = True
                End If
            End If
        End If
    End Sub

End Class
