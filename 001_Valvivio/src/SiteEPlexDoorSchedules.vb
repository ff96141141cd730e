Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' The schedules of each E-Plex door group of the site, in the site setup report. DataSource is
''' the "DoorGroups" table of CreateReport.SiteSetup; DoorGroupSchedulesDT is its
''' "DoorGroupSchedules" table, rows keyed by DoorGroup_ID.
''' </summary>
Partial Public Class SiteEPlexDoorSchedules
    Inherits Telerik.Reporting.Report

    Public Property DoorGroupSchedulesDT As DataTable

    Friend WithEvents Detail As DetailSection
    Friend WithEvents ScheduleTable As Table

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim DoorGroupHeader = Section(Of ReportHeaderSection)("DoorGroupHeader", 0.6,
                                                               Text("Title", "= My.Localize(""EPlexDoorSchedules"")", 0, 0, 19, "Caption"))
        ScheduleTable = ListTable("ScheduleTable", {"= My.Localize(""Schedule"")"}, {"=Fields.TZ_Name"}, 6, 0, 13)
        Detail = Section(Of DetailSection)("Detail", 1.2,
                                           Text("DoorGroupName", "=Fields.DG_Name", 0, 0, 6),
                                           ScheduleTable)
        Name = "SiteEPlexDoorSchedules"
        Items.AddRange(New ReportItemBase() {DoorGroupHeader, Detail})
        Width = Unit.Cm(19)
    End Sub

    ''' <summary>
    ''' Runs once per door group: the schedule table shows only that group's schedules.
    ''' </summary>
    Private Sub Detail_ItemDataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles Detail.ItemDataBinding
        Dim detailSection As Telerik.Reporting.Processing.DetailSection = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If detailSection Is Nothing OrElse DoorGroupSchedulesDT Is Nothing Then Return

        Dim doorGroupID As Guid = detailSection.DataObject.RawData.Row("ID")
        ScheduleTable.DataSource = DoorGroupSchedulesDT.Select(String.Format("DoorGroup_ID = '{0}'", doorGroupID))
    End Sub

End Class
