' Code-behind for a WPF user control that edits a door group: its assigned e-Plex doors, per-door
' ZAC values, schedule assignments and group ranges. Most handlers find their target through the
' DataContext of the clicked element, which is either an EPlexDoor or a GroupRange, while the
' control's own DataContext must be a DoorGroup. Adding and deleting doors changes the group's
' AssignedDoors collection, after connection checks and confirmation or validation. Data-layer
' exceptions are turned into localized message boxes, and unexpected ones are also logged.
' Collection view filters depend on the current list and grid selections, so the selection-changed
' handlers refresh those views to reapply them.
Imports System.Security
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Valvivio.ViewModels
Imports Valvivio.DAL.DALExceptions
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Threading

Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.ScheduleView
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls.Data.PropertyGrid
Imports Telerik.Windows.Data
Imports Microsoft.Expression.Encoder.Devices
Imports System.Windows.Data

Partial Public Class DoorGroupSetup
    Inherits UserControl



    ''' <summary>
    ''' Shared routed command whose Executed and CanExecute handlers below write a door's program
    ''' file, and allow it only for doors that are not wireless.
    ''' </summary>
    Public Shared DownloadCommand As RoutedCommand = New RoutedCommand()

    ''' <summary>
    ''' Popup that holds the lock-type picker, captured on mouse-up so ClosePopup can close it; it
    ''' is Nothing until the first such click, and ClosePopup expects it to be set.
    ''' </summary>
    Private clickSenderPopup As Popup


    ''' <summary>
    ''' Generates a ZAC for the door bound to the button; unlike the default-ZAC handler, any
    ''' exception from the door is not caught here.
    ''' </summary>
    Private Sub ZACbtn_Click(sender As Object, e As RoutedEventArgs) Handles ZACbtn.Click

        Dim view As EPlexDoor

        view = TryCast(sender.DataContext, EPlexDoor)

        If view IsNot Nothing Then
            view.GenerateZAC()
        End If

    End Sub
    ''' <summary>
    ''' Sets the default ZAC on the bound door, and shows any exception's message text instead of
    ''' letting it propagate.
    ''' </summary>
    Private Sub DefaultZACbtn_Click(sender As Object, e As RoutedEventArgs) Handles DefaultZACbtn.Click

        Dim view As EPlexDoor

        view = TryCast(sender.DataContext, EPlexDoor)

        If view IsNot Nothing Then
            Try
                view.Set7900DefaultZAC()
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End If

    End Sub
    ''' <summary>
    ''' The connection check returns early so no delete is attempted offline; the door comes from
    ''' the clicked element and the group from this control.
    ''' </summary>
    Private Sub DeleteDoor_Click(sender As Object, e As RoutedEventArgs)

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim caption As String = LocalizationExtension.GetResource("EPlexDoor", Nothing)
        Dim group As DoorGroup
        Dim eplexDoor As EPlexDoor
        Try
            eplexDoor = TryCast(sender.DataContext, EPlexDoor)
            group = TryCast(Me.DataContext, DoorGroup)
            ' Short-circuit order means the confirmation dialog appears only when both the group
            ' and the door resolved and the group has a door collection.
            If group IsNot Nothing AndAlso eplexDoor IsNot Nothing AndAlso
                group.AssignedDoors IsNot Nothing AndAlso
                HelperFunctions.ConfirmDelete(Utils.GetResource("EPlexDoor"), eplexDoor.Name, caption, True) Then
                group.AssignedDoors.Remove(eplexDoor)

            End If

        Catch ex As InvalidOperationException
            MessageBox.Show(ex.Message, caption,
                MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As SecurityException
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing),
                                         Utils.GetResource("EPlexDoor")), caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Any other failure is logged with full exception details, while the user sees only
            ' the generic localized delete error.
            Dim message As String = LocalizationExtension.GetResource("DeleteError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(message, caption,
               MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Also called from the picker popup's mouse-up with the picker item as sender, so that item's
    ''' DataContext must resolve to the DoorGroup for anything to happen.
    ''' </summary>
    Private Sub AddDoor_Click(sender As Object, e As RoutedEventArgs) Handles AddDoor.Click
        Dim view As DoorGroup = TryCast(sender.DataContext, DoorGroup)
        If view IsNot Nothing Then
            If Not DatabaseState.CanConnect Then
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            Dim removePendingError As New List(Of String)()
            ' Filled by validating the door shown in DoorDetails; a door is added only when that
            ' form has no context or its EPlexDoor validates, otherwise these errors are listed
            ' instead.
            Dim validationErrors As New List(Of ValvivioValidationError)()

            ' Try to Revalidate the Door Details form.
            If (DoorDetails.DataContext Is Nothing) OrElse
               (TypeOf DoorDetails.DataContext Is EPlexDoor AndAlso
                DirectCast(DoorDetails.DataContext, EPlexDoor).Validate(validationErrors)) Then
                'The form is probably not loaded, in which case just add the default value


                Try
                    If view.AssignedDoors IsNot Nothing Then
                        ' PB1 is the lock type unless the picker's current selection is an
                        ' EPlexLocks value.
                        Dim locktype As EPlexLocks = EPlexLocks.PB1
                        If EPlexDoorTypes IsNot Nothing AndAlso TypeOf EPlexDoorTypes.SelectedItem Is EPlexLocks Then
                            locktype = EPlexDoorTypes.SelectedItem
                        End If
                        ' Selecting the new door in the list makes it the item being edited.
                        Dim door = view.AssignedDoors.Create(locktype)
                        EPlexListBox.SelectedItem = door
                    End If
                Catch ex As SecurityException
                    Dim caption As String = LocalizationExtension.GetResource("EPlexDoor", Nothing)
                    MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing),
                                                  caption), caption, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            Else
                ' Refresh the screen so any other dirty fields validate if they need to.
                ValidationHelper.RevalidateBindings(DoorDetails, validationErrors)

                ' Show the validation errors.
                Dim messageBuilder As New System.Text.StringBuilder()
                For Each s In removePendingError
                    messageBuilder.AppendLine(s)
                Next
                ' Each error shows as "instance: message"; lines already present in
                ' removePendingError are skipped so they appear only once.
                For Each verr In validationErrors
                    Dim message As String = String.Format("{0}: {1}", verr.Instance, verr.ErrorMessage)
                    If Not removePendingError.Contains(message) Then
                        messageBuilder.AppendLine(message)
                    End If
                Next
                MessageBox.Show(messageBuilder.ToString(), LocalizationExtension.GetResource("EPlexDoor", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Relay function types are offered only for ePlex8500WiFi, WRX and PBLE locks, and all other
    ''' types only for other models; for example, a WRX door sees just ApartmentRelay and
    ''' CornerRelay. With no door selected, nothing passes.
    ''' </summary>
    Private Sub FunctionTypeCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim door = TryCast(EPlexListBox.SelectedItem, EPlexDoor)
        If door IsNot Nothing Then

            Select Case e.Item
                Case FunctionType.ApartmentRelay, FunctionType.CornerRelay
                    e.Accepted = If(door.LockModel = EPlexLocks.ePlex8500WiFi OrElse door.LockModel = EPlexLocks.WRX OrElse door.LockModel = EPlexLocks.PBLE, True, False)
                Case Else
                    e.Accepted = If(door.LockModel <> EPlexLocks.ePlex8500WiFi AndAlso door.LockModel <> EPlexLocks.WRX AndAlso door.LockModel <> EPlexLocks.PBLE, True, False)
            End Select
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' When the selected schedule assignment uses TimeZone.Always, the open and closed passage
    ''' modes are hidden; every other case accepts the item.
    ''' </summary>
    Private Sub PassageModeCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim vm = TryCast(Me.TimeZoneAssignmentGrid.SelectedItem, ScheduleAssignmentViewModel)
        If vm IsNot Nothing AndAlso Equals(vm.AssignedTimeZone, TimeZone.Always) Then
            If e.Item = PassageMode.PassageModeOpen OrElse e.Item = PassageMode.PassageModeClosed Then
                e.Accepted = False

                Return
            End If
        End If
        e.Accepted = True
    End Sub

    ''' <summary>
    ''' A new lock model changes which function types pass FunctionTypeCVS_Filter, so the view is
    ''' refreshed to reapply it.
    ''' </summary>
    Private Sub LockModelList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LockModelList.SelectionChanged
        Dim cvs = CType(sender.FindResource("FunctionTypeCVS"), CollectionViewSource)

        If cvs IsNot Nothing AndAlso cvs.View IsNot Nothing Then
            cvs.View.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Pushes the group into the DGSAVM view model; Loaded does the same, so the view model gets
    ''' the group whichever event sees it. The exact type check skips subclasses of DoorGroup.
    ''' </summary>
    Private Sub DoorGroupSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(DoorGroup) Then
            Dim vm As DoorGroupScheduleAssignmentViewModel = Me.FindResource("DGSAVM")
            vm.DoorGroup = Me.DataContext

        End If
    End Sub

    ''' <summary>
    ''' The file name is the door name with the listed characters removed, the localized door
    ''' caption if nothing is left, and at most 15 characters, saved as .dat in My Documents. For
    ''' example, "Main/Lobby: East" becomes "MainLobby East" (14 characters), giving "MainLobby
    ''' East.dat".
    ''' </summary>
    Private Sub DownloadCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Dim door As EPlexDoor = TryCast(e.OriginalSource.DataContext, EPlexDoor)
            If door IsNot Nothing Then
                Dim sFilename As String
                sFilename = System.Text.RegularExpressions.Regex.Replace(door.Name, "[\~#%&*{}/:<>?.|""]", "")
                If String.IsNullOrWhiteSpace(sFilename) Then
                    sFilename = LocalizationExtension.GetResource("EPlexDoor", Nothing)
                End If

                door.CreateMUnitFiles(String.Format("{0}\{1}.dat", My.Computer.FileSystem.SpecialDirectories.MyDocuments, If(sFilename.Length > 15, sFilename.Substring(0, 15), sFilename)))
            End If
        Catch ex As ValvivioEPlexProgramException
            MessageBox.Show(ex.Message, LocalizationExtension.GetResource("EPlexProgramFileError", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Unexpected errors are logged in full, and the localized title is used as both
            ' message and caption.
            Dim title As String = LocalizationExtension.GetResource("EPlexProgramFileError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "E-Plex Program File Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(title, title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' CanExecute stays False unless the source's DataContext is a door that is not wireless.
    ''' </summary>
    Private Sub DownloadCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        Dim door As EPlexDoor = TryCast(e.OriginalSource.DataContext, EPlexDoor)
        If door IsNot Nothing AndAlso Not door.IsWireless Then
            e.CanExecute = True
        End If

    End Sub

    ''' <summary>
    ''' The passage-mode filter depends on the selected assignment row, so changing rows refreshes
    ''' PassageModeCVS.
    ''' </summary>
    Private Sub TimeZoneAssignmentGrid_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles TimeZoneAssignmentGrid.SelectionChanged
        Dim cvs = CType(sender.FindResource("PassageModeCVS"), CollectionViewSource)

        If cvs IsNot Nothing AndAlso cvs.View IsNot Nothing Then
            cvs.View.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Besides passing the group to the view model, re-reads permission bindings each time the
    ''' control loads.
    ''' </summary>
    Private Sub DoorGroupSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType() Is GetType(DoorGroup) Then
            Dim vm As DoorGroupScheduleAssignmentViewModel = Me.FindResource("DGSAVM")
            vm.DoorGroup = Me.DataContext
        End If
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Force UI to refresh permissions.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        ' UpdateTarget re-evaluates the binding from its source, so the tab's Visibility follows
        ' the current permissions.
        SchAssignmentTab.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
    End Sub

    Private Delegate Sub ClosePopupDelegate()

    ''' <summary>
    ''' When called off the popup's dispatcher thread, it re-invokes itself synchronously on that
    ''' thread so IsOpen is set only where the popup lives.
    ''' </summary>
    Private Sub ClosePopup()
        If clickSenderPopup.Dispatcher.CheckAccess() Then
            clickSenderPopup.IsOpen = False
        Else
            clickSenderPopup.Dispatcher.Invoke(New ClosePopupDelegate(AddressOf ClosePopup), DispatcherPriority.Normal)
        End If
    End Sub

    ''' <summary>
    ''' Up and Down move the dropdown selection by one, clamped to the list bounds, and mark the key
    ''' handled. For example, with 3 items, Down at index 2 stays at 2 and Up at index 0 stays at 0;
    ''' with no items, Down sets the index to -1. Members are reached late-bound through sender.
    ''' </summary>
    Private Sub EPlexDoorTypes_KeyDown(sender As Object, e As KeyEventArgs)
        If (e.Key = Key.Down) Then
            If (sender.dropdowncontent.SelectedIndex + 1 >= sender.dropdowncontent.Items.Count) Then
                sender.dropdowncontent.selectedindex = sender.dropdowncontent.items.count - 1
                e.Handled = True
            Else
                sender.dropdowncontent.SelectedIndex = sender.dropdowncontent.SelectedIndex + 1
                e.Handled = True
            End If
        End If

        If (e.Key = Key.Up) Then
            If (sender.dropdowncontent.selectedindex - 1 > -1) Then
                sender.dropdowncontent.SelectedIndex = sender.dropdowncontent.SelectedIndex - 1
                e.Handled = True
            Else
                sender.dropdowncontent.selectedindex = 0
                e.Handled = True
            End If
        End If

    End Sub


    ''' <summary>
    ''' A click inside the picker popup closes it and then adds a door, with the clicked item passed
    ''' on as sender; clicks outside a popup do nothing.
    ''' </summary>
    Private Sub EPlexDoorTypes_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        clickSenderPopup = CType(sender, FrameworkElement).ParentOfType(Of Popup)()
        If clickSenderPopup IsNot Nothing Then
            ClosePopup()
            AddDoor_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Empties the group range bound to the clicked button.
    ''' </summary>
    Private Sub P3Clear_Click(sender As Object, e As RoutedEventArgs)
        Dim groupRange As GroupRange = TryCast(sender.DataContext, GroupRange)
        If groupRange IsNot Nothing Then
            groupRange.Clear()
        End If
    End Sub


    ''' <summary>
    ''' Accepts only groups numbered 255 or lower, so 255 passes and 256 is filtered out; the cast
    ''' assumes every item is a Group.
    ''' </summary>
    Private Sub Group255MaxCollectionViewSource_Filter(sender As Object, e As FilterEventArgs)
        If CType(e.Item, Group).Number <= 255 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' Refreshes GroupsCVS when the group box loads, so its filter runs against the items present
    ''' at that point.
    ''' </summary>
    Private Sub P3GroupsGroupBox_Loaded(sender As Object, e As RoutedEventArgs) Handles P3GroupsGroupBox.Loaded
        Dim cvs = TryCast(sender.FindResource("GroupsCVS"), CollectionViewSource)

        If cvs IsNot Nothing AndAlso cvs.View IsNot Nothing Then
            cvs.View.Refresh()
        End If

    End Sub

End Class
