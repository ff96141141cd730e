' Telerik report whose constructor sets itself up by calling InitializeComponent.
Partial Public Class TotalVisitors
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
