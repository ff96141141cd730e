Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

''' <summary>
''' The users a view filter applies to, kept in the ViewFilterPrincipals link table.
''' </summary>
Friend Class ViewFilterPrincipals

    ''' <summary>
    ''' The IDs of the filter's users as stored; empty while the database cannot be read.
    ''' </summary>
    Public Shared Function GetPrincipalIDs(ByVal viewFilterID As Guid) As List(Of Guid)
        ' The same empty list comes back when the filter has no users and when the database cannot
        ' be reached or opened.
        Dim ids As New List(Of Guid)
        If Not DatabaseState.CanConnect Then Return ids

        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return ids
            ' Reads straight from the database on each call; nothing is cached.
            Using command As DbCommand = GetNewCommand("SELECT ValvivioPrincipal_ID FROM ViewFilterPrincipals WHERE ViewFilter_ID = @ViewFilter_ID", connection, CommandTimeout)
                command.Parameters.Add(CreateParameterWithValue("@ViewFilter_ID", DbDataType.UniqueIdentifier, 16, viewFilterID))
                Using reader As DbDataReader = command.ExecuteReader()
                    While reader.Read()
                        ids.Add(reader.GetGuid(0))
                    End While
                End Using
            End Using
        End Using
        Return ids
    End Function

    ''' <summary>
    ''' Replaces the stored users of the filter with principalIDs, inside the transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal viewFilterID As Guid, ByVal principalIDs As IEnumerable(Of Guid), ByVal transaction As DbTransaction)
        ' Deleting every link first and then inserting gives replace semantics: an empty
        ' principalIDs leaves the filter with no users, and a rollback of the transaction restores
        ' the old set.
        Using command As DbCommand = GetNewCommand("DELETE FROM ViewFilterPrincipals WHERE ViewFilter_ID = @ViewFilter_ID", transaction.Connection, CommandTimeout)
            ' Each command is bound to the caller's transaction; sharing its connection alone does
            ' not enlist it.
            command.Transaction = transaction
            command.Parameters.Add(CreateParameterWithValue("@ViewFilter_ID", DbDataType.UniqueIdentifier, 16, viewFilterID))
            command.ExecuteNonQuery()
        End Using

        ' One INSERT per ID, each in its own round trip; an ID that appears twice in principalIDs
        ' is inserted twice.
        For Each principalID As Guid In principalIDs
            Using command As DbCommand = GetNewCommand("INSERT INTO ViewFilterPrincipals (ViewFilter_ID, ValvivioPrincipal_ID) VALUES (@ViewFilter_ID, @ValvivioPrincipal_ID)", transaction.Connection, CommandTimeout)
                command.Transaction = transaction
                command.Parameters.Add(CreateParameterWithValue("@ViewFilter_ID", DbDataType.UniqueIdentifier, 16, viewFilterID))
                command.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, principalID))
                command.ExecuteNonQuery()
            End Using
        Next
    End Sub

End Class

End Namespace
