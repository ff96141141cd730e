Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' Group access: for each group its readers (SubReportReaders, a GroupAccessReaders report the
''' caller sets) and the people whose credentials hold the group. DataSource is the "GroupAccess"
''' table of CreateReport.GroupAccess; the caller fills SiteName and OptionalFieldHeader.
''' </summary>
Partial Public Class GroupAccess
    Inherits Telerik.Reporting.Report

    Friend WithEvents ReportTitle As TextBox
    ''' <summary>
    ''' Starts empty in the page header beside the title, so it repeats on every page and shows only
    ''' the text the caller writes into it.
    ''' </summary>
    Friend WithEvents SiteName As TextBox
    Friend WithEvents GroupName As TextBox
    Friend WithEvents OptionalFieldHeader As TextBox
    ''' <summary>
    ''' Sits in the group header, which groupGroup repeats once for each Group_ID, so one reader
    ''' list is drawn per group.
    ''' </summary>
    Friend WithEvents SubReportReaders As SubReport
    Friend WithEvents GroupHeader As GroupHeaderSection
    Friend WithEvents Detail As DetailSection

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        ReportTitle = Text("ReportTitle", "= My.Localize(""GroupAccessReport"")", 0, 0, 12, "Caption")
        SiteName = Text("SiteName", String.Empty, 12, 0, 7, "Caption")
        GroupName = Text("GroupName", "=Fields.GroupName", 0, 0.2, 19, "Caption")
        SubReportReaders = New SubReport With {.Name = "SubReportReaders", .Location = New PointU(Unit.Cm(0), Unit.Cm(0.9)), .Size = New SizeU(Unit.Cm(19), Unit.Cm(0.6))}
        OptionalFieldHeader = Text("OptionalFieldHeader", String.Empty, 12, 1.6, 7, "Caption")
        GroupHeader = Section(Of GroupHeaderSection)("GroupHeader", 2.3,
                                                     GroupName, SubReportReaders,
                                                     Text("PersonNameHeader", "= My.Localize(""Name"")", 0, 1.6, 7, "Caption"),
                                                     Text("CredentialHeader", "= My.Localize(""Credential"")", 7, 1.6, 5, "Caption"),
                                                     OptionalFieldHeader)
        Detail = Section(Of DetailSection)("Detail", 0.6,
                                           Text("PersonName", "=Fields.PersonName", 0, 0, 7),
                                           Text("Credential", "= My.CredentialNumber(Fields.Number)", 7, 0, 5),
                                           Text("OptionalField", "=Fields.OptionalField", 12, 0, 7))
        Dim GroupFooter = Section(Of GroupFooterSection)("GroupFooter", 0.3)

        Dim groupGroup As New Telerik.Reporting.Group With {.Name = "groupGroup", .GroupHeader = GroupHeader, .GroupFooter = GroupFooter}
        groupGroup.Groupings.Add(New Grouping("=Fields.Group_ID"))
        Groups.Add(groupGroup)

        Name = "GroupAccess"
        Items.AddRange(New ReportItemBase() {Section(Of PageHeaderSection)("PageHeader", 1, ReportTitle, SiteName), GroupHeader, Detail, GroupFooter, PageFooter()})
        Width = Unit.Cm(19)
    End Sub

End Class
