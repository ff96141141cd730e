' Declares a class, using Telerik Reporting imports, whose constructor just calls
' InitializeComponent.
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing

Public Class TransactionReportGenerator

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
