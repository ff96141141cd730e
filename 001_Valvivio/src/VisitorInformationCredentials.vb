' Telerik report class whose constructor only calls InitializeComponent to set itself up.
Partial Public Class VisitorInformationCredentials
    Inherits Telerik.Reporting.Report

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
