Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' Each gateway with its network settings, its routers and the E-Plex doors it serves.
''' DataSource is the "Gateway" table of CreateReport.GatewayReport; RouterDT and EPlexDoorDT are
''' its "Router" and "EPlexDoor" tables, rows keyed by the parent gateway's GatewayID.
''' </summary>
Partial Public Class GatewayInformation
    Inherits Telerik.Reporting.Report

    Public Property RouterDT As DataTable
    Public Property EPlexDoorDT As DataTable

    Friend WithEvents Detail As DetailSection
    Friend WithEvents RouterTable As Table
    Friend WithEvents EPlexDoorTable As Table

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        RouterTable = ListTable("RouterTable", {"= My.Localize(""Router"")", "= My.Localize(""MACAddress"")"}, {"=Fields.Name", "=Fields.MACAddress"}, 1, 1.4, 9)
        EPlexDoorTable = ListTable("EPlexDoorTable", {"= My.Localize(""EPlexDoor"")", "= My.Localize(""LockModel"")"}, {"=Fields.Name", "= My.LockModel(Fields.LockModel)"}, 1, 2.8, 9)
        Detail = Section(Of DetailSection)("Detail", 4.2,
                                           Text("GatewayName", "=Fields.Name", 0, 0, 6, "Caption"),
                                           Text("Location", "=Fields.Location", 6, 0, 5),
                                           Text("MACAddress", "=Fields.MACAddress", 11, 0, 4),
                                           Text("IPAddress", "=Fields.IPAddress", 15, 0, 4),
                                           RouterTable, EPlexDoorTable)
        Name = "GatewayInformation"
        Items.AddRange(New ReportItemBase() {Section(Of PageHeaderSection)("PageHeader", 1, Text("ReportTitle", "= My.Localize(""GatewayInformation"")", 0, 0, 19, "Caption")), Detail, PageFooter()})
        Width = Unit.Cm(19)
    End Sub

    ''' <summary>
    ''' Runs once per gateway: the router and door tables show only that gateway's rows.
    ''' </summary>
    Private Sub Detail_ItemDataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles Detail.ItemDataBinding
        Dim detailSection As Telerik.Reporting.Processing.DetailSection = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If detailSection Is Nothing Then Return

        Dim gatewayID As Guid = detailSection.DataObject.RawData.Row("ID")
        If RouterDT IsNot Nothing Then RouterTable.DataSource = RouterDT.Select(String.Format("GatewayID = '{0}'", gatewayID))
        If EPlexDoorDT IsNot Nothing Then EPlexDoorTable.DataSource = EPlexDoorDT.Select(String.Format("GatewayID = '{0}'", gatewayID))
    End Sub

End Class
