Imports Valvivio.HelperClasses

''' <summary>
''' All E-Plex gateways of the installation (ApplicationSettings.Gateways), kept in step with the
''' rows the data layer adds or drops when it reloads them.
''' </summary>
Public Class GatewayList
    Inherits MTObservableCollection(Of Gateway)

    Protected Friend Sub New()
        MyBase.New(DAL.Gateway.GetGateways)
        AddHandler DAL.Gateway.GatewayAdded, AddressOf GatewayAdded
        AddHandler DAL.Gateway.GatewayDeleted, AddressOf GatewayDeleted
    End Sub

    ''' <summary>
    ''' Reloads the gateways; those changed in the database announce their changes.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim maxRowVersion As Long = DAL.Gateway.GetMaxRowVersion
        DAL.Gateway.Populate(keepChanges, (From g In Items Where g.WasModified Select g.ID).ToList)
        For Each item As Gateway In Items.ToList
            item.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Private Sub GatewayAdded(ByVal row As DataRow)
        If Not Items.Any(Function(x) Object.Equals(x.ID, row("ID"))) Then Add(New Gateway(row))
    End Sub

    Private Sub GatewayDeleted(ByVal row As DataRow)
        Dim item As Gateway = Items.FirstOrDefault(Function(x) Object.Equals(x.ID, row("ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))))
        If item IsNot Nothing Then Remove(item)
    End Sub

End Class
