Partial Public Class SystemLog
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Builds the report's designed layout whenever a new report instance is constructed.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
