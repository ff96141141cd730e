Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Partial Public Class ReaderAccess
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Report items exist only after InitializeComponent, so configure them afterwards.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        'Add any constructor code after InitializeComponent call.        
    End Sub
End Class
