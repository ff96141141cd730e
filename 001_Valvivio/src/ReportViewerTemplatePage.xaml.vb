Imports Telerik.Reporting

''' <summary>
''' Shows any report document in print preview; the main window treats it as a page with update controls.
''' </summary>
Public Class ReportViewerTemplatePage

    Public Sub New(ByVal report As IReportDocument)
        InitializeComponent()
        ReportPreviewer.ViewMode = Telerik.ReportViewer.Wpf.ViewMode.PrintPreview
        ReportPreviewer.ReportSource = New InstanceReportSource With {.ReportDocument = report}
    End Sub

    Private Sub ReportViewerTemplatePage_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ReportPreviewer.Focus()
    End Sub

End Class
