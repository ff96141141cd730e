' Telerik report whose constructor runs InitializeComponent whenever an instance is created.
Partial Public Class VisitorList
    Inherits Telerik.Reporting.Report
    Public Sub New()
        Me.InitializeComponent()
    End Sub
End Class
