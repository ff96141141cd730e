Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Valvivio.ReportItems

''' <summary>
''' The short people list: name, person type and state, and the numbers of the person's
''' credentials. DataSource is the "People" table of CreateReport.PeopleList; Credentials is its
''' "Credentials" table, rows keyed by the person's ID.
''' </summary>
Partial Public Class PeopleList
    Inherits Telerik.Reporting.Report

    Public Property Credentials As DataTable

    Friend WithEvents ReportTitle As TextBox
    Friend WithEvents Detail As DetailSection
    Friend WithEvents CredentialTable As Table

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        ReportTitle = Text("ReportTitle", "= My.Localize(""PeopleListReport"")", 0, 0, 19, "Caption")
        CredentialTable = ListTable("CredentialTable", {"= My.Localize(""Credential"")"}, {"= My.CredentialNumber(Fields.Number)"}, 12, 0, 7)
        Detail = Section(Of DetailSection)("Detail", 1.4,
                                           Text("PersonName", "=Fields.PersonName", 0, 0, 6),
                                           Text("PersonType", "=Fields.PersonType", 6, 0, 3.5),
                                           Text("Active", "= My.ActiveInactive(Fields.IsActive)", 9.5, 0, 2.5),
                                           CredentialTable)
        Name = "PeopleList"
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
