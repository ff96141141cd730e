' Defines a Telerik Reporting report whose constructor sets up its layout by calling
' InitializeComponent.
Partial Public Class SitePresent3Schedules
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
