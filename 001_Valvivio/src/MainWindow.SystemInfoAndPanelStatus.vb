' Handlers on the main window start the Windows system information tool, open a modal panel status
' dialog, and decide whether the panel status command may run. The dialog gets its style from a
' resource dictionary loaded by pack URI and its data from a new view model. Errors in either
' action are caught and shown in localized message boxes instead of propagating. Whether the
' command is enabled depends on the thread's principal, a role check and the registration check.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Telerik.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Local Variables & Properties"

    Private Sub ToolsWindowsSysInfoItem_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Process.Start with a bare executable name depends on the system finding it on the
            ' search path, and any launch failure is handled by the catch below.
            Process.Start("msinfo32")
        Catch ex As Exception
            ' The log entry holds the localized text plus the stack trace, while the user sees
            ' only the short message.
            ErrorManagement.LogError($"{ResourceTools.LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)}{Environment.NewLine}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("Tools", Nothing)),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    Private Sub PanelStatusCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Dim DialogWindow As New ValvivioDialogWindow With {
            .Title = ResourceTools.LocalizationExtension.GetResource("PanelStatus", Nothing),
            .WindowStartupLocation = WindowStartupLocation.CenterScreen,
            .WindowState = WindowState.Normal,
            .SizeToContent = SizeToContent.Manual
        }
            ' A new ResourceDictionary is loaded from the pack URI on every call, and its
            ' "PanelStatusStyle" entry is used as the dialog style.
            DialogWindow.Style = (New ResourceDictionary With {.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")}).Item("PanelStatusStyle")

            DialogWindow.DataContext = New PanelStatusViewModel With {.Title = ResourceTools.LocalizationExtension.GetResource("PanelStatus", Nothing)}

            ' ShowDialog blocks until the dialog closes, so exceptions raised while it is open
            ' also reach the catch below.
            DialogWindow.ShowDialog()
        Catch ex As Exception
            ' The localized format string takes the localized dialog name as its argument, and the
            ' error is not logged here.
            MessageBox.Show(CStr(String.Format(ResourceTools.LocalizationExtension.GetResource("ErrorOpening", Nothing), ResourceTools.LocalizationExtension.GetResource("PanelStatus", Nothing))),
                            CStr(ResourceTools.LocalizationExtension.GetResource("PanelStatus", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PanelStatusCommand_CanExecute(sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Thread.CurrentPrincipal is per thread, so this reads the principal of the UI thread. Any
        ' principal that is not a ValvivioPrincipal yields Nothing and disables the command.
        Dim CurrentUser = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        'Only allow those that have rights to View-PanelStatus. Also check if we have license for CYVORIA.
        If (CurrentUser IsNot Nothing AndAlso CurrentUser.IsInRole("View-PanelStatus") AndAlso SoftwareRegistration.IsCYVORIALicense) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

#End Region

End Class
