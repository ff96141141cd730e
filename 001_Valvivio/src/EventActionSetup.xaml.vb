' Code behind an editor for the actions of a TransactionSettings data context. Picking a type in
' AddActionComboBox creates an action of that type and selects it in ActionListBox, and each list
' item's delete button asks for confirmation before removing its action. On load, the
' permission-bound IsEnabled values of the combo box and each delete button are re-read.
' TypeCheckConverter lets XAML bindings test an object's runtime type name against a string
' parameter.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

Public Class EventActionSetup

    Private Sub EventActionSetup_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        AddActionComboBox.Focus()
    End Sub

    Private Sub UpdatePermissionBindings()
        AddActionComboBox.GetBindingExpression(Control.IsEnabledProperty).UpdateTarget()
        ' ContainerFromItem returns Nothing for items whose list containers have not been
        ' generated yet, so those items are skipped rather than searched.
        For Each item In ActionListBox.Items
            Dim itemContainer As ListBoxItem = CType(ActionListBox.ItemContainerGenerator.ContainerFromItem(item), ListBoxItem)
            If itemContainer IsNot Nothing Then
                Dim deleteButton As Button = HelperFunctions.FindChildByName(Of Button)(itemContainer, "DeleteButton")
                If deleteButton IsNot Nothing Then
                    deleteButton.GetBindingExpression(Button.IsEnabledProperty).UpdateTarget()
                End If
            End If
        Next
    End Sub

    Private Sub AddActionComboBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles AddActionComboBox.SelectionChanged
        Dim NewAction As EventAction = Nothing
        ' The combo box's first entry is a placeholder, so indices shift down by one: index 0
        ' gives -1 and creates nothing, and index 1 gives the enum member whose value is 0.
        Dim selectedIndex As EventActionType = AddActionComboBox.SelectedIndex - 1
        If selectedIndex >= 0 Then
            Dim currentActions As TransactionSettings = CType(Me.DataContext, TransactionSettings)
            If currentActions IsNot Nothing AndAlso currentActions.Actions IsNot Nothing Then
                ' Only Email, Command, Map and Video are handled, and any other value leaves
                ' NewAction as Nothing. Map and Video also need the site to have at least one map
                ' or video device, or a warning is shown instead.
                Select Case selectedIndex
                    Case EventActionType.Email, EventActionType.Command
                        NewAction = currentActions.Actions.Create(selectedIndex)
                    Case EventActionType.Map
                        If CType(currentActions.Parent, Site).Maps.Count = 0 Then
                            MessageBox.Show(CStr(LocalizationExtension.GetResource("NoActiveMaps", Nothing)), CStr(LocalizationExtension.GetResource("MapAction", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Else
                            NewAction = currentActions.Actions.Create(selectedIndex)
                        End If
                    Case EventActionType.Video
                        If CType(currentActions.Parent, Site).VideoDevices.Count = 0 Then
                            MessageBox.Show(CStr(LocalizationExtension.GetResource("NoVideoDevicesOnSite", Nothing)), CStr(LocalizationExtension.GetResource("VideoAction", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Else
                            NewAction = currentActions.Actions.Create(selectedIndex)
                        End If
                End Select
                ' This selects the newly created action. When nothing was created, the selection
                ' is cleared.
                ActionListBox.SelectedItem = NewAction
            End If
        End If
        ' Resetting to the placeholder lets the same type be picked again. It also raises
        ' SelectionChanged again, which reaches -1 and exits without doing anything.
        AddActionComboBox.SelectedIndex = 0
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim EventAction As EventAction = CType(CType(sender, Button).DataContext, EventAction)
        If EventAction IsNot Nothing Then
            Dim ActionType As String = String.Empty
            ' The exact runtime type is compared, so a subclass of these action types matches none
            ' of them. In that case ActionType stays empty when it is passed to the confirmation.
            Dim EventActionType = EventAction.GetType()
            If EventActionType Is GetType(EmailAction) Then
                ActionType = CStr(LocalizationExtension.GetResource("EmailAction", Nothing))
            ElseIf EventActionType Is GetType(CommandAction) Then
                ActionType = CStr(LocalizationExtension.GetResource("CommandAction", Nothing))
            ElseIf EventActionType Is GetType(MapAction) Then
                ActionType = CStr(LocalizationExtension.GetResource("MapAction", Nothing))
            ElseIf EventActionType Is GetType(VideoAction) Then
                ActionType = CStr(LocalizationExtension.GetResource("VideoAction", Nothing))
            End If

            If HelperFunctions.ConfirmDeleteType(ActionType, CStr(LocalizationExtension.GetResource("EventSetup", Nothing))) Then
                Dim CurrentTransaction As TransactionSettings = CType(Me.DataContext, TransactionSettings)
                If CurrentTransaction IsNot Nothing Then
                    CurrentTransaction.Actions.Remove(EventAction)
                End If
            End If
        End If
    End Sub
End Class

Class TypeCheckConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The type's simple name, without its namespace, is compared ignoring case. An EmailAction
        ' with the parameter "emailaction" gives True, and a missing value or parameter gives
        ' False.
        If value IsNot Nothing AndAlso parameter IsNot Nothing AndAlso String.Compare(value.GetType().Name, CStr(parameter), True) = 0 Then
            Return True
        End If
        Return False
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Converting back is not supported, so this converter only suits one-way bindings.
        Throw New NotImplementedException()
    End Function
End Class
