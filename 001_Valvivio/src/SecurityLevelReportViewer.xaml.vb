Imports Telerik.Reporting

''' <summary>
''' Shows a security level report document in print preview.
''' </summary>
Public Class SecurityLevelReportViewer

    Public Sub New(ByVal report As IReportDocument)
        InitializeComponent()
        ' Print preview shows the report laid out as printed pages.
        ReportPreviewer.ViewMode = Telerik.ReportViewer.Wpf.ViewMode.PrintPreview
        ' The supplied document is wrapped as an instance source, so the viewer renders it as
        ' passed.
        ReportPreviewer.ReportSource = New InstanceReportSource With {.ReportDocument = report}
    End Sub

    Private Sub SecurityLevelReportViewer_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The previewer takes keyboard focus as soon as the window shows.
        ReportPreviewer.Focus()
    End Sub

End Class
