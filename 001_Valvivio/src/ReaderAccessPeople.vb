' Defines a Telerik report that sets itself up by calling InitializeComponent when constructed.
Partial Public Class ReaderAccessPeople
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()

    End Sub

End Class
