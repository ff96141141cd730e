Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' Deleted people: one block per person (name, type, who deleted them and when) with the deleted
''' credentials they held. DataSource is the "People" table of CreateReport.DeletedPeople;
''' Credentials is its "Credentials" table, rows keyed by PersonID.
''' </summary>
Partial Public Class DeletedPeople
    Inherits Telerik.Reporting.Report

    Public Property Credentials As DataTable

    Friend WithEvents ReportTitle As TextBox
    Friend WithEvents Detail As DetailSection
    Friend WithEvents CredentialTable As Table

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        ReportTitle = Text("ReportTitle", "= My.Localize(""DeletedPeopleReport"")", 0, 0, 19, "Caption")
        CredentialTable = ListTable("CredentialTable", {"= My.Localize(""Credential"")", "= My.Localize(""Type"")", "= My.Localize(""Name"")"},
                                    {"= My.CredentialNumber(Fields.Number)", "= My.CredentialType(Fields.Type)", "=Fields.Name"}, 1, 1.4, 6)
        Detail = Section(Of DetailSection)("Detail", 2.8,
                                           Text("PersonName", "=Fields.PersonName", 0, 0, 6, "Caption"),
                                           Text("PersonType", "=Fields.PersonType", 6, 0, 4),
                                           Text("UserName", "=Fields.UserName", 10, 0, 5),
                                           Text("LastUpdate", "= My.ConvertDateFromUTCDate(Fields.LastUpdate)", 15, 0, 4),
                                           Text("CredentialCount", "= My.LocalizeWithNumber(""Credentials"", Fields.CredCount)", 0, 0.7, 6),
                                           CredentialTable)
        Name = "DeletedPeople"
        Items.AddRange(New ReportItemBase() {Section(Of PageHeaderSection)("PageHeader", 1, ReportTitle), Detail, PageFooter()})
        Width = Unit.Cm(19)
    End Sub

    ''' <summary>
    ''' Runs once per person: the credential table shows only that person's credentials.
    ''' </summary>
    Private Sub Detail_ItemDataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles Detail.ItemDataBinding
        Dim detailSection As Telerik.Reporting.Processing.DetailSection = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If detailSection Is Nothing OrElse Credentials Is Nothing Then Return

        Dim personID As Guid = detailSection.DataObject.RawData.Row("PersonID")
        CredentialTable.DataSource = Credentials.Select(String.Format("PersonID = '{0}'", personID))
    End Sub

End Class
