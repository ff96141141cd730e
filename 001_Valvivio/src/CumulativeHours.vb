' Telerik report whose constructor builds its layout by calling InitializeComponent.
Partial Public Class CumulativeHours
    Inherits Telerik.Reporting.Report

    Public Sub New()
        InitializeComponent()

    End Sub

End Class
