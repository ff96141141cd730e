Imports System.Data.Common

Namespace DAL
    ''' <summary>
    ''' Data access for the door access levels: the time zone of each group at each reader of a
    ''' site.
    ''' </summary>
    Friend Class DoorGroupAccessLevel

        Friend Shared ReadOnly Data As New GroupAccessLevelTable("DoorGroupAccessLevel", "Reader_ID")

        Public Shared Function Create() As DataRow
            Return Data.Create()
        End Function

        Public Shared Sub Delete(ByVal row As DataRow)
            Data.Delete(row)
        End Sub

        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            Data.Save(rows, transaction)
        End Sub

        ''' <summary>
        ''' Gives every group of the site access at each reader of the panel that has none yet,
        ''' with the time zone given, inside the transaction.
        ''' </summary>
        Public Shared Sub InsertPanelAccessLevels(ByVal siteID As Guid, ByVal panelID As Guid, ByVal timeZoneID As Guid, ByVal transaction As DbTransaction)
            Using command As DbCommand = GetNewCommand("INSERT INTO DoorGroupAccessLevel (Site_ID, Group_ID, Reader_ID, TimeZone_ID) " &
                                                       "SELECT @Site_ID, sg.Group_ID, r.ID, @TimeZone_ID FROM SiteGroups sg INNER JOIN Reader r ON r.Panel_ID = @Panel_ID " &
                                                       "WHERE sg.Site_ID = @Site_ID AND r.Deleted = 0 AND NOT EXISTS (SELECT 1 FROM DoorGroupAccessLevel d " &
                                                       "WHERE d.Site_ID = @Site_ID AND d.Group_ID = sg.Group_ID AND d.Reader_ID = r.ID)", transaction.Connection, 90)
                command.Transaction = transaction
                command.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, siteID))
                command.Parameters.Add(CreateParameterWithValue("@Panel_ID", Enums.DbDataType.UniqueIdentifier, panelID))
                command.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, timeZoneID))
                command.ExecuteNonQuery()
            End Using
        End Sub

    End Class
End Namespace
