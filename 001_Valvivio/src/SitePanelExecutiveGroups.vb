' Defines a Telerik report whose constructor sets up its components through InitializeComponent.
Partial Public Class SitePanelExecutiveGroups
    Inherits Telerik.Reporting.Report

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
