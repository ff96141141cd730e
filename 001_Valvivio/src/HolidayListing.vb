' Telerik report class whose constructor runs InitializeComponent when each instance is created.
Partial Public Class HolidayListing
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
