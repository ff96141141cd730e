Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' The schedule of each door of the site, in the site setup report. DataSource is the "Doors"
''' table of CreateReport.SiteSetup.
''' </summary>
Partial Public Class SiteDoorSchedules
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Each row of the Doors table gives one detail line: door, panel and schedule name, with
    ''' My.NotAssigned applied to the schedule.
    ''' </summary>
    Friend WithEvents Detail As DetailSection

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim DoorHeader = Section(Of ReportHeaderSection)("DoorHeader", 1.2,
                                                          Text("Title", "= My.Localize(""DoorSchedules"")", 0, 0, 19, "Caption"),
                                                          Text("DoorHeader", "= My.Localize(""Door"")", 0, 0.6, 6, "Caption"),
                                                          Text("PanelHeader", "= My.Localize(""Panel"")", 6, 0.6, 6, "Caption"),
                                                          Text("ScheduleHeader", "= My.Localize(""Schedule"")", 12, 0.6, 7, "Caption"))
        Detail = Section(Of DetailSection)("Detail", 0.6,
                                           Text("DoorName", "=Fields.Name", 0, 0, 6),
                                           Text("PanelName", "=Fields.PanelName", 6, 0, 6),
                                           Text("ScheduleName", "=My.NotAssigned(Fields.TimeZoneName)", 12, 0, 7))
        Name = "SiteDoorSchedules"
        Items.AddRange(New ReportItemBase() {DoorHeader, Detail})
        Width = Unit.Cm(19)
    End Sub

End Class
