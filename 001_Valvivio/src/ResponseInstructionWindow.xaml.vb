' A window for viewing and answering one transaction, which it takes from DataContext and keeps
' for all handlers. Loading records the comment text and status as a baseline. Saving moves that
' baseline, and closing compares against it to decide whether to ask about unsaved changes.
' Buttons open the instruction's map in a reusable read-only window, open video for each linked
' camera and show a printable report. Saving and the close prompt both depend on the current
' principal holding Edit-TransactionResponse.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports Telerik.Reporting
Imports System.ComponentModel
Imports System.Windows.Controls
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Valvivio.DAL

Public Class ResponseInstructionWindow

    ''' <summary>
    ''' Set once in Loaded from DataContext; the click and close handlers all dereference it.
    ''' </summary>
    Private CurrentTransaction As Transaction
    ''' <summary>
    ''' Baseline comment text and status. Closing compares current values against these, so each
    ''' successful save must update both.
    ''' </summary>
    Private OldResponse As String
    Private OldStatus As Enums.TransactionStatus

    Public Sub New()
        Me.InitializeComponent()
        Me.ResizeMode = Windows.ResizeMode.NoResize
    End Sub

    Private Sub ResponseInstructionWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' TryCast yields Nothing for a non-Transaction DataContext, and the next line dereferences
        ' it, so the window needs a Transaction as DataContext before it loads.
        CurrentTransaction = TryCast(DataContext, Transaction)
        ' Without a response instruction both buttons are disabled, even when video actions exist,
        ' because the video check sits only in the Else branch.
        If CurrentTransaction.ResponseInstruction Is Nothing Then
            ShowMapButton.IsEnabled = False
            ShowVideoButton.IsEnabled = False
        Else
            If CurrentTransaction.ResponseInstruction.Map Is Nothing Then
                ShowMapButton.IsEnabled = False
            Else
                ShowMapButton.IsEnabled = True
            End If
            If CurrentTransaction.VideoAction Is Nothing Then
                ShowVideoButton.IsEnabled = False
            Else
                ShowVideoButton.IsEnabled = True
            End If
        End If
        ' The baseline comment is read from the control rather than the transaction, so it is
        ' whatever ResponseComment shows at load.
        OldResponse = ResponseComment.Text
        OldStatus = CurrentTransaction.Status
    End Sub

    Private Sub ShowMapButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ShowMapButton.Click
        If CurrentTransaction.ResponseInstruction Is Nothing Then
            Exit Sub
        End If
        If CurrentTransaction.ResponseInstruction.Map Is Nothing Then
            Exit Sub
        End If
        Dim m As Map
        Dim exist As ValvivioDialogWindow

        m = CurrentTransaction.ResponseInstruction.Map
        exist = Nothing
        'Look to see if map is already open
        For Each w In Application.Current.Windows
            If TypeOf (w) Is ValvivioDialogWindow Then
                If TypeOf DirectCast(w, ValvivioDialogWindow).Content Is AuroraMap Then
                    If DirectCast(DirectCast(w, ValvivioDialogWindow).Content, AuroraMap).Map = m Then
                        exist = DirectCast(w, ValvivioDialogWindow)
                        Exit For
                    End If
                End If
            End If
        Next
        If exist Is Nothing Then
            Dim myMap = New AuroraMap
            ' New map views are read-only and receive the map's parent as their site before Load.
            myMap.SetValue(AuroraTemplate.ReadOnlyProperty, True)
            myMap.Site = DirectCast(m.Parent, Site)

            myMap.Load(m)
            Dim win As New ValvivioDialogWindow

            ' propagates the size of the Template to the Window
            win.SizeToContent = SizeToContent.Manual
            ' Each dimension is the map's own size, capped at the maximized primary screen size
            ' minus 6 and two border widths. For example, a maximized height of 1050 with border
            ' width 4 caps at 1050 - 6 - 8 = 1036, so a 1200-high map gets 1036 and an 800-high
            ' map keeps 800.
            If m.Height < SystemParameters.MaximizedPrimaryScreenHeight - 6.0 - 2.0 * SystemParameters.BorderWidth Then
                win.Height = m.Height
            Else
                win.Height = SystemParameters.MaximizedPrimaryScreenHeight - 6.0 - 2.0 * SystemParameters.BorderWidth
            End If
            If m.Width < SystemParameters.MaximizedPrimaryScreenWidth - 6.0 - 2.0 * SystemParameters.BorderWidth Then
                win.Width = m.Width
            Else
                win.Width = SystemParameters.MaximizedPrimaryScreenWidth - 6.0 - 2.0 * SystemParameters.BorderWidth
            End If
            win.Title = m.Name
            win.Content = myMap
            win.Show()

        Else
            ' An existing window is reloaded with the map and its site, then brought forward.
            CType(exist.Content, AuroraMap).Site = DirectCast(m.Parent, Site)
            CType(exist.Content, AuroraMap).Load(m)
            exist.Activate()
        End If

    End Sub

    Private Sub ShowVideoButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ShowVideoButton.Click
        ' Opens one viewer per video action, passing the device, camera number and transaction
        ' date to the helper for its manufacturer. Device types not listed in the Select are
        ' skipped without notice.
        For Each action As VideoAction In CurrentTransaction.VideoAction
            Select Case action.VideoDevice.Type
                Case VideoDeviceManufacturerEnum.Exacq
                    DisplayDVRHelper.ShowExacqDVR(action.VideoDevice, action.Camera.Number, CurrentTransaction.Date)
                Case VideoDeviceManufacturerEnum.Avigilon
                    DisplayDVRHelper.ShowAvigilonDVR(action.VideoDevice, action.Camera.Number, CurrentTransaction.Date)
                Case VideoDeviceManufacturerEnum.Milestone
                    DisplayDVRHelper.ShowMilestone(action.VideoDevice, action.Camera.Number, CurrentTransaction.Date)
                Case VideoDeviceManufacturerEnum.OpenEye, VideoDeviceManufacturerEnum.OpenEyeRecorder, VideoDeviceManufacturerEnum.OpenEyeCloud, VideoDeviceManufacturerEnum.OpenEyeNVR
                    DisplayDVRHelper.ShowOpenEye(action.VideoDevice, action.Camera.Number, CurrentTransaction.Date)
                Case VideoDeviceManufacturerEnum.i3International
                    DisplayDVRHelper.Showi3InternationalDVR(action.VideoDevice, action.Camera.Number, CurrentTransaction.Date)
                Case VideoDeviceManufacturerEnum.ONSSI
                    DisplayDVRHelper.ShowONSSIDVR(action.VideoDevice, action.Camera.Number, CurrentTransaction.Date)
                Case VideoDeviceManufacturerEnum.ValvivioSpec
                    DisplayDVRHelper.ShowValvivioSpecDVR(action.VideoDevice, action.Camera.Number, CurrentTransaction.Date)
                Case VideoDeviceManufacturerEnum.Salient
                    DisplayDVRHelper.ShowSalientDVR(action.VideoDevice, action.Camera.Number, CurrentTransaction.Date)
                Case VideoDeviceManufacturerEnum.Hikvision
                    DisplayDVRHelper.ShowHikvisionDVR(action.VideoDevice, action.Camera.Number, CurrentTransaction.Date)

            End Select
        Next

    End Sub

    Private Sub PrintButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PrintButton.Click
        Dim dialog As New ValvivioDialogWindow()
        dialog.Title = CStr(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
        dialog.Content = New ReportViewerPage(CurrentTransaction)
        dialog.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
        dialog.WindowState = Windows.WindowState.Maximized
        ' Shown modally, so this window waits until the report dialog is closed.
        dialog.ShowDialog()

    End Sub

    Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SaveButton.Click
        Save()

    End Sub

    Private Sub Save()
        ' Permission is checked before anything changes, so a user without the role alters neither
        ' the response nor the baseline.
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)).IsInRole("Edit-TransactionResponse") Then
            MessageBox.Show(String.Format(CStr(LocalizationExtension.GetResource("NoPermissionToEdit", Nothing)), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
            Using New WaitCursor
                ' A response is created only when none exists and the comment differs from the
                ' baseline. An existing response is not replaced here. Save runs in every case, so
                ' a status change is stored even with an unchanged comment.
                If CurrentTransaction.Response Is Nothing Then
                    If OldResponse.Equals(ResponseComment.Text) Then
                    Else
                        CurrentTransaction.Response = CurrentTransaction.CreateTransactionResponse(ResponseComment.Text)
                    End If
                End If
                CurrentTransaction.Save()
            End Using
            ' The baseline moves only after Save succeeds. On an exception it keeps the old
            ' values, so closing will still prompt.
            OldResponse = ResponseComment.Text
            OldStatus = CurrentTransaction.Status
        Catch ex As InvalidOperationException
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioConcurrencyException
            Dim msg, caption As String
            caption = CStr(LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing))

            msg = CStr(LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing))

            If MessageBox.Show(msg, caption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = Windows.MessageBoxResult.No Then
                CurrentTransaction.Refresh(False)
            Else
                Try
                    CurrentTransaction.Refresh(True)
                    CurrentTransaction.Save()
                    OldResponse = ResponseComment.Text
                    OldStatus = CurrentTransaction.Status
                Catch retryEx As Exception
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, retryEx.ToString, retryEx.StackTrace))
                    MessageBox.Show(CStr(LocalizationExtension.GetResource("SaveError", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        Catch ex As Exception
            ' Any other failure is logged with its text and stack trace, and the user sees a
            ' generic save error.
            Dim msg As String
            msg = CStr(LocalizationExtension.GetResource("SaveError", Nothing))
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(msg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ResponseInstructionWindow_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyClass.Closing
        ' The change check runs only when the database is reachable and the user may edit;
        ' otherwise the window closes without asking. Either a status change or a comment that
        ' differs from the baseline counts as unsaved.
        If DbExtensions.DatabaseState.CanConnect AndAlso (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)).IsInRole("Edit-TransactionResponse") Then
            If OldStatus <> CurrentTransaction.Status OrElse Not OldResponse.Equals(ResponseComment.Text) Then
                Dim result = MessageBox.Show(CType(LocalizationExtension.GetResource("SaveChangesQuestion", Nothing), String), CType(LocalizationExtension.GetResource("ConfirmExit", Nothing), String), MessageBoxButton.YesNo, MessageBoxImage.Exclamation)

                ' e.Cancel is never set, so the window closes after either answer, even when the
                ' Yes save fails. No rolls the transaction back through RejectChanges.
                Select Case result
                    Case MessageBoxResult.Yes
                        Using New WaitCursor
                            Save()
                        End Using
                    Case MessageBoxResult.No
                        CurrentTransaction.RejectChanges()
                End Select
            End If
        End If
    End Sub

    Private Sub Status_Filter(ByVal sender As System.Object, ByVal e As System.Windows.Data.FilterEventArgs)
        ' Hides the Errors status from a filtered status list. Each item is converted with CInt,
        ' so items must be convertible to Integer.
        If CInt(e.Item) = Enums.TransactionStatus.Errors Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If

    End Sub
End Class
