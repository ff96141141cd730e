Imports Telerik.Reporting.Drawing
Imports Valvivio.Enums
Imports System.Drawing
Imports Valvivio.DAL.DbExtensions
Imports Telerik.Reporting.Processing
Imports ReportProcessingException = Telerik.Reporting.Processing.ReportProcessingException

Namespace DAL
    Partial Friend Class CreateReport

#Region "System Functions"

        ''' <summary>
        ''' Returns the System Log data as a datatable
        ''' </summary>
        Friend Shared Function SystemLog(
            siteIDs As List(Of Guid),
            includeSystemLogsAcrossSites As Boolean,
            searchByDateRange As Boolean,
            searchByUpdatedBy As Boolean,
            searchByWorkstation As Boolean,
            searchByTransactionType As Boolean,
            searchByObjectType As Boolean,
            searchByName As Boolean,
            searchByDetails As Boolean,
            maxNumber As Integer,
            Optional startTime As DateTime = Nothing,
            Optional endTime As DateTime = Nothing,
            Optional updatedByID As Guid = Nothing,
            Optional workstation As String = Nothing,
            Optional transactionType As Integer = -1,
            Optional objectType As Enums.ObjectType = CType(-1, Enums.ObjectType),
            Optional name As String = Nothing,
            Optional details As String = Nothing) As DataTable
            ' Callers must handle Nothing here and on a failed open, which is distinct from an
            ' empty table.
            If Not DatabaseState.CanConnect Then Return Nothing

            Dim returnTable As New DataTable
            Using Connection = GetNewConnection()
                Try
                    Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' Clearing CanConnect makes later calls return Nothing at the first check
                    ' without trying to open another connection.
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                'Declared out here to silence warning
                Dim siteIdLabels = siteIDs.Select(Function(id, index) String.Format("@SiteId{0}", index)).ToArray()
                Dim siteIdLabelsCommaSeparated As String = String.Join(",", siteIdLabels)

                Using Command = GetNewCommand(90)
                    'Assemble filters
                    Dim query = String.Format("SELECT TOP {0} SystemTransaction.*, [Site].Name AS SiteName, " &
                                 "ValvivioPrincipal.GivenName + ' ' + ValvivioPrincipal.Surname AS UserName " &
                                 "FROM SystemTransaction WITH (NOLOCK) LEFT OUTER JOIN [Site] ON [Site].ID = SystemTransaction.Site_ID " &
                                 "INNER JOIN ValvivioPrincipal ON ValvivioPrincipal.ID = SystemTransaction.ValvivioPrincipal_ID ", maxNumber)
                    ' The {0} placeholder is appended after the first String.Format has already
                    ' filled TOP, so it survives until CommandText is set and is then replaced by
                    ' the @SiteId labels.
                    query += "WHERE (SystemTransaction.Site_ID IN ({0}) "
                    ' The closing parenthesis keeps both site conditions grouped, so every later
                    ' AND filter applies to rows without a site as well as to rows from the listed
                    ' sites.
                    query += If(includeSystemLogsAcrossSites, "OR SystemTransaction.Site_ID Is NULL) ", ") ")
                    If searchByDateRange Then
                        ' BETWEEN includes both endpoints.
                        query += "AND (TransactionDate BETWEEN @StartDate AND @EndDate) "
                        Command.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, ConvertDateToUTCDate(startTime)))
                        Command.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, ConvertDateToUTCDate(endTime)))
                    End If
                    If searchByUpdatedBy Then
                        query += "AND ValvivioPrincipal_ID = @Principal_ID "
                        Command.Parameters.Add(CreateParameterCheckValue("@Principal_ID", DbDataType.UniqueIdentifier, updatedByID))
                    End If
                    If searchByWorkstation Then
                        ' A blank workstation drops this filter even when searchByWorkstation is
                        ' set. The name and details filters behave the same way.
                        If Not String.IsNullOrWhiteSpace(workstation) Then
                            query += "AND Workstation LIKE @Workstation "
                            ' Size 257 leaves room for the two % wildcards around a 255-character
                            ' value.
                            Command.Parameters.Add(CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 257, "%" & workstation & "%"))
                        End If
                    End If
                    If searchByTransactionType Then
                        query += "AND SystemTransaction.Type = @TransactionType "
                        Command.Parameters.Add(CreateParameterCheckValue("@TransactionType", DbDataType.Int, transactionType))
                    End If
                    If searchByObjectType Then
                        'So there's an inconsistency in the database, in which Valvivio Principals earlier got recorded with their object type as ValvivioCard. I seem to recall this was to facilitate auditing on card names (not that the UI still does this)
                        'So here we're coding for that eventuality
                        If objectType = Enums.ObjectType.ValvivioPrincipal Then
                            ' Principal rows are matched under the ValvivioPrincipal, ValvivioIdentity
                            ' or legacy ValvivioCard name. @ObjectType itself is added after the branch
                            ' because both branches use it.
                            query += "AND ObjectType IN (@ObjectType, @OtherType, @LegacyType) "
                            Command.Parameters.Add(CreateParameterWithValue("@OtherType", DbDataType.NVarChar, 255, Enums.ObjectType.ValvivioIdentity.ToString))
                            Command.Parameters.Add(CreateParameterWithValue("@LegacyType", DbDataType.NVarChar, 255, "ValvivioCard"))
                        Else
                            query += "AND ObjectType = @ObjectType "
                        End If
                        ' Object types are compared as enum names, so renaming an enum member
                        ' stops it matching existing rows.
                        Command.Parameters.Add(CreateParameterWithValue("@ObjectType", DbDataType.NVarChar, 255, objectType.ToString))
                    End If
                    If searchByName Then
                        If Not String.IsNullOrWhiteSpace(name) Then
                            query += "AND ObjectString LIKE @ObjectString "
                            Command.Parameters.Add(CreateParameterWithValue("@ObjectString", DbDataType.NVarChar, 257, "%" & name & "%"))
                        End If
                    End If
                    If searchByDetails Then
                        If Not String.IsNullOrWhiteSpace(details) Then
                            query += "AND DescriptionFormat LIKE @DescriptionFormat "
                            Command.Parameters.Add(CreateParameterWithValue("@DescriptionFormat", DbDataType.NVarChar, -1, "%" & details & "%"))
                        End If
                    End If
                    ' Sorting newest first makes TOP keep the most recent maxNumber rows rather
                    ' than an arbitrary set.
                    query += "ORDER BY TransactionDate DESC"


                    'Execute query
                    Command.CommandText = String.Format(query, siteIdLabelsCommaSeparated)
                    Command.Connection = Connection

                    'Add our Site IDs as parameters into query. Done quite ugly because note we also needed their labels for the IN statement (done above)
                    'There's advantages to using this parameter instead of simply writing them into the query, one (obvious) reason being the optimizer 'knows' what the parameter is (see comments on bug report KDV3 262)
                    'Also, dates shouldn't be written into queries as literals since literals of this type can be misjudged depending on server regional settings
                    For p = 0 To siteIdLabels.Length - 1
                        ' Labels and IDs share the index p, so @SiteId2 is bound to siteIDs(2);
                        ' both lists must stay in the same order.
                        Command.Parameters.Add(CreateParameterCheckValue(siteIdLabels(p), DbDataType.UniqueIdentifier, siteIDs(p)))
                    Next

                    'Execute
                    Using DataAdapter = GetNewDataAdapter(Command, ReportTimeout)
                        DataAdapter.Fill(returnTable)
                        Return returnTable
                    End Using
                End Using
            End Using
        End Function

#End Region


    End Class
End Namespace
