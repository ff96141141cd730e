' A Telerik report whose constructor calls InitializeComponent so the report is set up when
' created.
Partial Public Class CumulativeHoursDayDetails
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
