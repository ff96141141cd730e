' Handles the page's CSV export button and decides whether the page may be navigated away from.
' Export checks that the database is reachable, builds a CSV table from CurrentReport, writes it
' into a folder named after the page title under the user's Documents folder, and then passes the
' file to Process.Start. Navigation is allowed only when the database can connect and ConfirmExit
' agrees. At that point the handler detaches itself from NavigationService.
Imports System.DirectoryServices.AccountManagement
Imports System.Windows.Controls.Data.DataForm
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports BaseClassLibrary
Imports System.Printing
Imports System.Printing.Interop
Imports System.Windows
Imports System.Windows.Navigation
Imports System.IO
Imports System.Security.Permissions
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports Telerik.Windows.Controls.Docking
Imports Telerik.Windows.Controls.Navigation
Imports Microsoft.Expression.Encoder.Devices
Imports Telerik.Windows.Controls.ScheduleView
Imports Telerik.Reporting
Imports Telerik.Reporting.Processing

Imports System.Text
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Imports Valvivio.DAL
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools

Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page

    Private Sub ExportReportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportReportButton.Click

        ' Stops before any report work when the database is unreachable, so the user sees only the
        ' connection message.
        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return
        End If

        Try

            Dim filePath As String = String.Empty

            Dim csvReport = CurrentReport.MakeCsvReport(False)
            ' Nothing returned means no transactions matched the search, so an info message is
            ' shown and no file is written.
            If csvReport Is Nothing Then
                HelperFunctions.DisplayInfoMessage(CStr(LocalizationExtension.GetResource("NoTransactionsFoundWithSearchCriteria", Nothing)), Title)
                Return
            End If

            Try
                Dim appDir As String = String.Format("{0}\{1}\", Environment.GetFolderPath(Environment.SpecialFolder.Personal), Title)

                If Not IO.Directory.Exists(appDir) Then
                    IO.Directory.CreateDirectory(appDir)
                End If

                filePath = String.Format("{0} {1} {2} {3} {4} {5}.csv", appDir, Title, LocalizationExtension.GetResource("From", Nothing).ToLower(), CurrentReport.FromDate.ToString("yyyy-MM-dd"), LocalizationExtension.GetResource("To1", Nothing).ToLower(), CurrentReport.ToDate.ToString("yyyy-MM-dd"))

                ' Disposing the writer closes the file before Process.Start receives it; a
                ' previous export with the same dates is overwritten.
                Using writer As New StreamWriter(filePath)
                    DataTableWriter.WriteDataTable(csvReport, writer, True)
                End Using

                System.Diagnostics.Process.Start(filePath)

                Return
            Catch ex As Exception
                HelperFunctions.DisplayExceptionMessage(CStr(LocalizationExtension.GetResource("ErrorDuringReportExport", Nothing)), Title, ex)
                Return
            End Try

        Catch ex As System.Security.SecurityException
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
        Catch ex As ValvivioValidationException
            Dim sb As New StringBuilder

            ' Each invalid property's message goes on its own line of a single error dialog.
            For Each invalidField As ValvivioValidationError In ex.InvalidPropertyErrors
                sb.AppendLine(invalidField.ErrorMessage)
            Next
            HelperFunctions.DisplayErrorMessage(sb.ToString, Title)

        Catch ex As ValvivioDatabaseConnectionLostException
            'don't display error messge instead tell user to setup DB
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try

    End Sub

    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If DatabaseState.CanConnect Then
            If ConfirmExit() Then
                ' The handler detaches once the exit is confirmed, so it does not prompt again on
                ' later navigations.
                RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
            Else
                e.Cancel = True
            End If
        Else
            ' While the database cannot connect, every navigation away from the page is cancelled.
            e.Cancel = True
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler

End Class
