Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' What a door's schedule does on a holiday, nested in HolidaySummaryDetails. DataSource is the
''' "Schedules" table of CreateReport.HolidayDetails; the rows shown are those of the TimeZoneID,
''' HolidayID and DoorID parameters the caller passes.
''' </summary>
Partial Public Class HolidaySummarySchedules
    Inherits Telerik.Reporting.Report

    Friend WithEvents Detail As DetailSection

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Detail = Section(Of DetailSection)("Detail", 0.6,
                                           Text("HolidayType", "= My.Localize(""Holiday"") + "" "" + CStr(Fields.HolidayType)", 0, 0, 4),
                                           Text("StatusTimes", "=Fields.StatusTimes", 4, 0, 15))
        Filters.Add(New Filter("=CStr(Fields.TimeZoneID)", FilterOperator.Equal, "=Parameters.TimeZoneID.Value"))
        Filters.Add(New Filter("=CStr(Fields.HolidayID)", FilterOperator.Equal, "=Parameters.HolidayID.Value"))
        Filters.Add(New Filter("=CStr(Fields.DoorID)", FilterOperator.Equal, "=Parameters.DoorID.Value"))
        Name = "HolidaySummarySchedules"
        Items.Add(Detail)
        Width = Unit.Cm(19)
    End Sub

End Class
