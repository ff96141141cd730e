Partial Public Class EPlexDoorAccess
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Needs a Door_ID column, since each door's table filters on it.
    ''' </summary>
    Public Property PeopleDT As DataTable

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub detail_ItemDataBinding(sender As Object, e As EventArgs) Handles detail.ItemDataBinding
        ' The processing element for which the ItemDataBinding event is raised.
        Dim detail = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If detail Is Nothing Then
            Return
        End If

        Dim DoorID As Guid

        ' The data object bound to the processing element.
        Dim currentDataObject As Object = detail.DataObject.RawData

        ' Access "Door_ID" field of the data object.
        DoorID = currentDataObject.Row("Door_ID")

        If PeopleDT IsNot Nothing Then
            ' Rebinds the inner table per door, keeping only PeopleDT rows whose Door_ID matches
            ' this detail row.
            DoorDetailsTable.DataSource = PeopleDT.Select(String.Format("Door_ID = '{0}'", DoorID))
        End If

    End Sub
End Class
