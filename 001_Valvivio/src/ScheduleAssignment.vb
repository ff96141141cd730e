' Telerik Reporting report whose constructor does nothing but call InitializeComponent.
Partial Public Class ScheduleAssignment
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()

    End Sub
End Class
