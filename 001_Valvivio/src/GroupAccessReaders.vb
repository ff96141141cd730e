Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' The readers and floors of one group with the schedule of each, nested in GroupAccess. The
''' caller adds the Group parameter and the filter on it; SubReportSchedules shows the schedule's
''' times when the caller sets it. DataSource is the "Readers" table of CreateReport.GroupAccess.
''' </summary>
Partial Public Class GroupAccessReaders
    Inherits Telerik.Reporting.Report

    Friend WithEvents SubReportSchedules As SubReport
    Friend WithEvents Detail As DetailSection

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        SubReportSchedules = New SubReport With {.Name = "SubReportSchedules", .Location = New PointU(Unit.Cm(1), Unit.Cm(0.6)), .Size = New SizeU(Unit.Cm(18), Unit.Cm(0.6))}
        Dim ReaderHeader = Section(Of ReportHeaderSection)("ReaderHeader", 0.6,
                                                          Text("ReaderNameHeader", "= My.Localize(""Reader"")", 0, 0, 9, "Caption"),
                                                          Text("ScheduleHeader", "= My.Localize(""Schedule"")", 9, 0, 10, "Caption"))
        Detail = Section(Of DetailSection)("Detail", 1.2,
                                           Text("ReaderName", "=Fields.ReaderName", 0, 0, 9),
                                           Text("ScheduleName", "= My.NoAccessTimeZone(Fields.TimeZoneName)", 9, 0, 10),
                                           SubReportSchedules)
        Name = "GroupAccessReaders"
        Items.AddRange(New ReportItemBase() {ReaderHeader, Detail})
        Width = Unit.Cm(19)
    End Sub

End Class
