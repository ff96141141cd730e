' Fills a nested report from the shared table InfoDT, which must be set before processing. Each
' detail row binds its door-group table to that site's distinct groups, and each nested lock table
' binds to the rows for its group.
Imports Telerik.Reporting.Processing
Partial Public Class EPlexLowBatteries

    Public Property InfoDT As DataTable

    Public Sub New()
        InitializeComponent()

    End Sub

    Private Sub Detail_ItemDataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles Detail.ItemDataBinding
        Dim detailSection As Telerik.Reporting.Processing.DetailSection = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If detailSection Is Nothing Then Return
        Dim SiteID As Guid = DirectCast(detailSection.DataObject.RawData.Row("Site_ID"), Guid)
        If InfoDT IsNot Nothing AndAlso SiteID <> Guid.Empty Then
            ' ToTable(True, ...) drops duplicate group and site combinations before filtering by
            ' site, so each group is listed once.
            DoorGroupTable.DataSource = New DataView(InfoDT).ToTable(True, "DG_ID", "DGName", "Site_ID").Select(String.Format("Site_ID = '{0}'", SiteID)).Distinct()
        End If
    End Sub

    Private Sub LockTable_ItemDataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles LockTable.ItemDataBinding
        Dim table As Telerik.Reporting.Processing.Table = TryCast(sender, Telerik.Reporting.Processing.Table)
        If table Is Nothing Then Return
        ' The parent data is one of the DataRows bound per site, so RawData is indexed directly.
        Dim DG_ID As Guid = DirectCast(table.DataObject.RawData("DG_ID"), Guid)
        If InfoDT IsNot Nothing AndAlso DG_ID <> Guid.Empty Then
            table.DataSource = InfoDT.Select(String.Format("DG_ID = '{0}'", DG_ID))
        End If
    End Sub

End Class
