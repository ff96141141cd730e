Imports Valvivio.HelperClasses

''' <summary>
''' The communication servers that connect the panels (ApplicationSettings.CommunicationServers),
''' kept in step with the rows the data layer adds or drops when it reloads them.
''' </summary>
Public Class CommunicationServerList
    Inherits MTObservableCollection(Of CommunicationServer)

    Protected Friend Sub New()
        MyBase.New(DAL.CommunicationServer.GetCommunicationServer)
        AddHandler DAL.CommunicationServer.CommunicationServerAdded, AddressOf CommunicationServerAdded
        AddHandler DAL.CommunicationServer.CommunicationServerDeleted, AddressOf CommunicationServerDeleted
    End Sub

    ''' <summary>
    ''' Reloads the servers; those changed in the database announce their changes.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim maxRowVersion As Long = DAL.CommunicationServer.GetMaxRowVersion
        DAL.CommunicationServer.Populate(keepChanges, (From s In Items Where s.WasModified Select s.ID).ToList)
        For Each item As CommunicationServer In Items.ToList
            item.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Private Sub CommunicationServerAdded(ByVal row As DataRow)
        If Not Items.Any(Function(x) Object.Equals(x.ID, row("ID"))) Then Add(New CommunicationServer(row))
    End Sub

    Private Sub CommunicationServerDeleted(ByVal row As DataRow)
        Dim item As CommunicationServer = Items.FirstOrDefault(Function(x) Object.Equals(x.ID, row("ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))))
        If item IsNot Nothing Then Remove(item)
    End Sub

End Class
