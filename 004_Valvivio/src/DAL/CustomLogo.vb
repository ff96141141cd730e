Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' The installation's custom logo, kept in the CustomLogo column of the settings row (read with
''' the rest of the row by DAL.Settings).
''' </summary>
Friend Class CustomLogo

    ''' <summary>
    ''' Stores the logo's image bytes; Nothing removes it.
    ''' </summary>
    Public Shared Sub Save(ByVal logo As Byte())
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Using command As DbCommand = GetNewCommand("UPDATE ApplicationSettings SET CustomLogo = @CustomLogo", connection, 90)
                command.Parameters.Add(CreateParameterWithValue("@CustomLogo", DbDataType.Image, -1, If(logo Is Nothing, CObj(DBNull.Value), logo)))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
End Namespace
