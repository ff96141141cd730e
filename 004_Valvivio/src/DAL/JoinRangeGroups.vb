Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' The group links of the typed group ranges: a Present3's groups A and B (table Present3Groups)
''' and a door's dual custody master, supervisor and any-card ranges (table DualCustodyGroups).
''' Each link row holds the owner's ID, a group's ID and the range type.
''' </summary>
Friend Class JoinRangeGroups

    Private Shared ReadOnly _tables As New Dictionary(Of String, DataTable)

    ''' <summary>
    ''' The table and owner column of the owner's links.
    ''' </summary>
    Private Shared Sub TableOf(ByVal owner As Base, ByRef tableName As String, ByRef ownerColumn As String)
        If TypeOf owner Is Global.Valvivio.Present3 Then
            tableName = "Present3Groups" : ownerColumn = "Present3_ID"
        Else
            tableName = "DualCustodyGroups" : ownerColumn = "Door_ID"
        End If
    End Sub

    Private Shared Function LinkTable(ByVal tableName As String) As DataTable
        SyncLock _tables
            If Not _tables.ContainsKey(tableName) Then _tables(tableName) = CreateTableAndFillSchema(tableName)
            Return _tables(tableName)
        End SyncLock
    End Function

    ''' <summary>
    ''' The site's groups linked to the owner's range of the given type, read from the database.
    ''' </summary>
    Public Shared Function GetGroups(ByVal owner As Base, ByVal rangeType As Integer, ByVal site As Global.Valvivio.Site) As List(Of Global.Valvivio.Group)
        Dim result As New List(Of Global.Valvivio.Group)
        If Not DatabaseState.CanConnect Then Return result
        Dim tableName As String = Nothing, ownerColumn As String = Nothing
        TableOf(owner, tableName, ownerColumn)

        Dim groupIDs As New List(Of Guid)
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return result
            Using command As DbCommand = GetNewCommand(String.Format("SELECT Group_ID FROM [{0}] WHERE [{1}] = @Owner_ID AND [Type] = @Type", tableName, ownerColumn), connection, 90)
                command.Parameters.Add(CreateParameterWithValue("@Owner_ID", DbDataType.UniqueIdentifier, owner.ID))
                command.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, rangeType))
                Using reader As DbDataReader = command.ExecuteReader()
                    While reader.Read()
                        groupIDs.Add(reader.GetGuid(0))
                    End While
                End Using
            End Using
        End Using
        result.AddRange(site.Groups.Where(Function(g) groupIDs.Contains(g.ID)))
        Return result
    End Function

    ''' <summary>
    ''' Deletes the owner's stored links of the range type in the transaction.
    ''' </summary>
    Public Shared Sub ClearOldRangeFromDatabase(ByVal owner As Base, ByVal rangeType As Integer, ByVal transaction As DbTransaction)
        Dim tableName As String = Nothing, ownerColumn As String = Nothing
        TableOf(owner, tableName, ownerColumn)
        Using command As DbCommand = GetNewCommand(String.Format("DELETE FROM [{0}] WHERE [{1}] = @Owner_ID AND [Type] = @Type", tableName, ownerColumn), transaction.Connection, 90)
            command.Transaction = transaction
            command.Parameters.Add(CreateParameterWithValue("@Owner_ID", DbDataType.UniqueIdentifier, owner.ID))
            command.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, rangeType))
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' A new link row of the owner's range, added to its table and written by Save.
    ''' </summary>
    Public Shared Function Create(ByVal owner As Base, ByVal groupID As Guid, ByVal rangeType As Integer) As DataRow
        Dim tableName As String = Nothing, ownerColumn As String = Nothing
        TableOf(owner, tableName, ownerColumn)
        LinkTable(tableName)
        Dim row As DataRow = CreateRow(tableName, ownerColumn, owner.ID, "Group_ID", groupID, "Type", rangeType)
        AddRow(row, tableName)
        Return row
    End Function

    ''' <summary>
    ''' Inserts the new link rows in the transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        For Each row As DataRow In rows
            If row.RowState <> DataRowState.Added Then Continue For
            Dim ownerColumn As String = row.Table.Columns(0).ColumnName
            Using command As DbCommand = GetNewCommand(String.Format("INSERT INTO [{0}] ([{1}], Group_ID, [Type]) VALUES (@Owner_ID, @Group_ID, @Type)", row.Table.TableName, ownerColumn), transaction.Connection, 90)
                command.Transaction = transaction
                command.Parameters.Add(CreateParameterWithValue("@Owner_ID", DbDataType.UniqueIdentifier, row(ownerColumn)))
                command.Parameters.Add(CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, row("Group_ID")))
                command.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, row("Type")))
                command.ExecuteNonQuery()
            End Using
        Next
    End Sub

End Class
End Namespace
