' Builds report data from the visit and door-lock tables and returns it as ADO.NET tables for
' callers to bind or chart. VisitInformation switches on a numeric report type. It produces either
' raw query rows (people with one visit, people with repeat visits, or visits with an optional
' per-person field) or per-month and per-week visitor counts with a running total. EPlexDoorAccess
' fills one DataSet with a site's door list and a person-to-door access list. EPlexLowBatteries
' lists wireless locks with a raised battery status for the caller's working sites. Each method
' checks DatabaseState.CanConnect first and returns Nothing when it is False or the connection
' will not open; otherwise it runs all its commands on one connection that the Using disposes at
' the end.
Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.Objects

Namespace DAL
Partial Friend Class CreateReport

#Region "Linking Data"

    ''' <summary>
    ''' Returns a DataTable whose columns depend on reportType: types 0 and 1 take their columns
    ''' from the query result, while types 2, 3 and 4 define them in code. A reportType outside 0 to
    ''' 4 matches no Case and returns an empty table with no columns. A negative visitStatus removes
    ''' the status filter, and a blank or whitespace givenName or surname removes that name filter.
    ''' startDate and endDate are converted to UTC before they reach the database.
    ''' </summary>
    Friend Shared Function VisitInformation(ByVal reportType As Integer, ByVal visitStatus As Integer,
                                            ByVal startDate As DateTime, ByVal endDate As DateTime,
                                            ByVal givenName As String, ByVal surname As String,
                                            ByVal printMiddleName As Boolean,
                                            ByVal reportOptionalField As OptionalField) As DataTable

        ' CanConnect is also set to False by the other two methods after a failed open, so once
        ' that happens this method returns Nothing at once instead of an empty table.
        If DatabaseState.CanConnect = False Then Return Nothing
        Dim visitsDT As New DataTable

        ' This one connection serves every command below, including the new command built on each
        ' loop pass of types 2 and 3. The Using closes it on every exit, including the early
        ' Return.
        Using dbConnection As DbConnection = Common.GetNewConnection

            If Common.OpenConnection(dbConnection) = False Then Return Nothing

            Select Case reportType
                Case 0 'One column, each person labeled with a different ID
                    Using dbCommand As DbCommand = Common.GetNewCommand(90)
                        'Selects people who have only visited once
                        Dim strSQL As String = String.Format("SELECT DISTINCT PeopleByVisit.Person_ID, {0} AS PersonName, Visit.* FROM Visit " &
                                                             "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                                             "JOIN Person on Person.ID = PeopleByVisit.Person_ID ",
                                                             GetPersonName(printMiddleName))
                        'Will only select times if within ranges, and person only visited once
                        If visitStatus >= 0 Then
                            ' The subquery keeps only people with exactly one PeopleByVisit row
                            ' among the visits inside the range (and with the given status). The
                            ' outer WHERE repeats the range and status, so the Visit columns
                            ' returned are that single visit. A person with one visit in range
                            ' still qualifies even if they have other visits outside it.
                            strSQL &= "WHERE PeopleByVisit.Person_ID IN " &
                                          "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                          "     FROM Visit JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                          "    WHERE Arrival >= @StartDate AND Departure <= @EndDate " &
                                          "    AND Visit.Status = @VisitStatus " &
                                          "    GROUP BY PeopleByVisit.Person_ID HAVING COUNT(PeopleByVisit.Person_ID) = 1) " &
                                      "AND Arrival >= @StartDate AND Departure <= @EndDate " &
                                      "AND Visit.Status = @VisitStatus "
                            ' @VisitStatus is created only in this branch, because only this form
                            ' of the SQL refers to it.
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", DbDataType.Int, visitStatus))
                        Else
                            strSQL &= "WHERE PeopleByVisit.Person_ID IN " &
                                         "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                         "     FROM Visit JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                         "    WHERE Arrival >= @StartDate AND Departure <= @EndDate " &
                                         "    GROUP BY PeopleByVisit.Person_ID HAVING COUNT(PeopleByVisit.Person_ID) = 1) " &
                                     "AND Arrival >= @StartDate AND Departure <= @EndDate "
                        End If
                        ' The name filters are appended after the IN subquery. They narrow which
                        ' qualifying people are returned but do not change the one-visit count.
                        ' The % on both sides makes this a substring match, so "ann" matches any
                        ' given name that contains it.
                        If String.IsNullOrWhiteSpace(givenName) = False Then
                            strSQL &= "AND Person.GivenName LIKE @GivenName "
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 52, "%" & givenName & "%"))
                        End If
                        If String.IsNullOrWhiteSpace(surname) = False Then
                            strSQL &= "AND Person.Surname LIKE @Surname "
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 52, "%" & surname & "%"))
                        End If
                        ' Sorting by arrival and then visit ID keeps all people of one visit
                        ' together, and PersonName orders them within that visit.
                        strSQL &= "ORDER BY Visit.Arrival, Visit.ID, PersonName"
                        ' Both bounds go through ConvertDateToUTCDate, so the stored Arrival and
                        ' Departure values are compared against UTC times.
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))
                        dbCommand.CommandText = strSQL
                        dbCommand.Connection = dbConnection

                        ' Fill creates the table's columns from the result set, since no columns
                        ' are added for types 0 and 1 beforehand.
                        Using dataAdapter As DbDataAdapter = Common.GetNewDataAdapter(dbCommand, ReportTimeout)
                            dataAdapter.Fill(visitsDT)
                        End Using
                    End Using

                Case 1 'One column, all people who have a different name
                    Using dbCommand As DbCommand = Common.GetNewCommand(90)
                        ' Type 1 uses the same filters as type 0, but HAVING COUNT > 1 keeps
                        ' people with two or more visits in range. Only Person_ID and PersonName
                        ' are selected, so DISTINCT reduces each person to one row however many
                        ' visits they made.
                        Dim strSQL As String = String.Format("SELECT DISTINCT PeopleByVisit.Person_ID, {0} AS PersonName FROM Visit " &
                                     "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                     "JOIN Person on Person.ID = PeopleByVisit.Person_ID ",
                                     GetPersonName(printMiddleName))
                        'Will only select times if within ranges, and person only visited more than once
                        If visitStatus >= 0 Then
                            strSQL &= "WHERE PeopleByVisit.Person_ID IN " &
                                          "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                          "     FROM Visit JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                          "    WHERE Arrival >= @StartDate AND Departure <= @EndDate " &
                                          "    AND Visit.Status = @VisitStatus " &
                                          "    GROUP BY PeopleByVisit.Person_ID HAVING COUNT(PeopleByVisit.Person_ID) > 1) " &
                                      "AND Arrival >= @StartDate AND Departure <= @EndDate " &
                                      "AND Visit.Status = @VisitStatus "
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", DbDataType.Int, visitStatus))
                        Else
                            strSQL &= "WHERE PeopleByVisit.Person_ID IN " &
                                          "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                          "     FROM Visit JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                          "    WHERE Arrival >= @StartDate AND Departure <= @EndDate " &
                                          "    GROUP BY PeopleByVisit.Person_ID HAVING COUNT(PeopleByVisit.Person_ID) > 1) " &
                                      "AND Arrival >= @StartDate AND Departure <= @EndDate "
                        End If
                        If String.IsNullOrWhiteSpace(givenName) = False Then
                            strSQL &= "AND Person.GivenName LIKE @GivenName "
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 52, "%" & givenName & "%"))
                        End If
                        If String.IsNullOrWhiteSpace(surname) = False Then
                            strSQL &= "AND Person.Surname LIKE @Surname "
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 52, "%" & surname & "%"))
                        End If
                        ' Rows carry no visit columns, so the order is by name only.
                        strSQL &= "ORDER BY PersonName"
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))
                        dbCommand.CommandText = strSQL
                        dbCommand.Connection = dbConnection

                        Using dataAdapter As DbDataAdapter = Common.GetNewDataAdapter(dbCommand, ReportTimeout)
                            dataAdapter.Fill(visitsDT)
                        End Using
                    End Using

                Case 2 'Monthly count of people per month, based on arrival dates
                    Dim startInterval As DateTime = Utils.ConvertDateToUTCDate(startDate)
                    ' Month edges come from the UTC-converted dates, so months are split on UTC
                    ' calendar days. startMonth is midnight on the first day of the start month.
                    Dim startMonth As DateTime = New DateTime(startInterval.Year, startInterval.Month, 1, 0, 0, 0)
                    Dim endInterval As DateTime = Utils.ConvertDateToUTCDate(endDate)
                    ' endMonth serves only to compute monthCount; its day and time do not affect
                    ' the count.
                    Dim endMonth As DateTime = New DateTime(endInterval.Year, endInterval.Month, Date.DaysInMonth(endInterval.Year, endInterval.Month), 23, 59, 59)
                    ' monthCount is the number of month steps from start to end. For example, a
                    ' start in month 11 and an end in month 2 of the next year give
                    ' (1*12)+(2-11)=3, and the loop below runs for 0 to 3, which is four months.
                    Dim monthCount As Integer = ((endMonth.Year - startMonth.Year) * 12) + (endMonth.Month - startMonth.Month)
                    Dim totals As Integer = 0

                    ' The columns are declared up front because rows are built by hand from a
                    ' reader rather than by an adapter Fill.
                    visitsDT.Columns.Add(New DataColumn("StartDate", GetType(DateTime)))
                    visitsDT.Columns.Add(New DataColumn("EndDate", GetType(DateTime)))
                    visitsDT.Columns.Add(New DataColumn("TotalVisitors", GetType(Integer)))
                    visitsDT.Columns.Add(New DataColumn("Totals", GetType(Integer)))

                    Dim newRow As DataRow = Nothing

                    'Line chart should only increment by one, as one return row represents one month
                    For monthInterval As Integer = 0 To monthCount
                        ' Each pass covers the half-open range from baseInterval up to nextMonth.
                        ' AddMonths on the first of a month lands on the first of the next month.
                        ' A visit arriving at midnight on the 1st therefore counts in the new
                        ' month only. endOfMonth is midnight on the month's last day and is used
                        ' only as the EndDate display value.
                        Dim baseInterval As DateTime = startMonth.AddMonths(monthInterval)
                        Dim nextMonth As DateTime = baseInterval.AddMonths(1)
                        Dim endOfMonth As DateTime = nextMonth.AddDays(-1)

                        'Gets specific values of information per visit and sees if visitor matches other queries.
                        Using dbCommand As DbCommand = Common.GetNewCommand(600)
                            ' Only Arrival decides the month here, unlike types 0, 1 and 4, which
                            ' also test Departure. COUNT(DISTINCT Person_ID) counts a person once
                            ' per month even if they have several visits in it. A fresh command
                            ' each pass gets its own parameter set with that month's bounds.
                            Dim strSQL As String = "SELECT COUNT (DISTINCT PeopleByVisit.Person_ID) AS VisitorCount FROM Visit " &
                                     "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                     "JOIN Person on Person.ID = PeopleByVisit.Person_ID " &
                                     "WHERE PeopleByVisit.Person_ID IN " &
                                         "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                         "    FROM Visit JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID) " &
                                     "AND Arrival >= @StartDate AND Arrival < @EndDate "

                            If visitStatus >= 0 Then
                                strSQL &= "AND Visit.Status = @VisitStatus "
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", DbDataType.Int, visitStatus))
                            End If
                            If String.IsNullOrWhiteSpace(givenName) = False Then
                                strSQL &= "AND Person.GivenName LIKE @GivenName "
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 52, "%" & givenName & "%"))
                            End If
                            If String.IsNullOrWhiteSpace(surname) = False Then
                                strSQL &= "AND Person.Surname LIKE @Surname "
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 52, "%" & surname & "%"))
                            End If

                            ' The bounds are passed as computed, with no second UTC conversion,
                            ' because startMonth was already built from the converted date.
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, baseInterval))
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, nextMonth))

                            dbCommand.CommandText = strSQL
                            dbCommand.Connection = dbConnection

                            Using dataReader As DbDataReader = dbCommand.ExecuteReader

                                ' An aggregate COUNT with no GROUP BY returns one row even when
                                ' nothing matches, so each month gets a row, with 0 when it has no
                                ' visitors.
                                If dataReader.HasRows Then
                                    If dataReader.Read Then

                                        newRow = visitsDT.NewRow

                                        newRow("StartDate") = baseInterval
                                        newRow("EndDate") = endOfMonth
                                        newRow("TotalVisitors") = dataReader("VisitorCount")
                                        ' Totals is a running sum of the per-month counts, not a
                                        ' count of distinct people over the whole range. A person
                                        ' who arrives in two different months adds 1 to each month
                                        ' and 2 to the final total. For example, monthly counts of
                                        ' 3, 0 and 5 give Totals of 3, 3 and 8.
                                        totals += CInt(dataReader("VisitorCount"))
                                        newRow("Totals") = totals

                                        visitsDT.Rows.Add(newRow)
                                    End If
                                End If
                            End Using
                        End Using
                    Next

                Case 3 'Weekly count of people per week, based on arrival dates
                    Dim startInterval As DateTime = Utils.ConvertDateToUTCDate(startDate)
                    ' Steps back to the Monday of the start date's week, treating Sunday as day 7
                    ' so that a Sunday belongs to the week that began six days earlier. For
                    ' example, a Wednesday (DayOfWeek 3) moves by 1-3 = -2 days, and a Sunday
                    ' moves by 1-7 = -6 days.
                    Dim startWeek As DateTime = startInterval.AddDays(1 - IIf(startInterval.DayOfWeek = DayOfWeek.Sunday, 7, startInterval.DayOfWeek))

                    Dim endInterval As DateTime = Utils.ConvertDateToUTCDate(endDate)
                    ' Steps forward to the Sunday that ends the end date's week. A Friday (5)
                    ' moves +2 days, and a Sunday stays put because 7-7 = 0.
                    Dim endWeek As DateTime = endInterval.AddDays(7 - IIf(endInterval.DayOfWeek = DayOfWeek.Sunday, 7, endInterval.DayOfWeek))

                    ' With WeekOfYear and vbSunday, DateDiff counts the Sunday-start week
                    ' boundaries passed between the two dates, which here equals the number of
                    ' Monday-to-Sunday weeks. For example, a Wednesday start and a Friday end of
                    ' the following week give a Monday startWeek and an endWeek 13 days later. Two
                    ' Sundays fall in that span, so weekCount is 2 and the loop runs for
                    ' weekInterval 0 and 1.
                    Dim weekCount As Integer = DateDiff(DateInterval.WeekOfYear, startWeek, endWeek, vbSunday, vbFirstJan1)
                    Dim baseInterval As DateTime
                    Dim totals As Integer = 0

                    visitsDT.Columns.Add(New DataColumn("StartDate", GetType(DateTime)))
                    visitsDT.Columns.Add(New DataColumn("EndDate", GetType(DateTime)))
                    visitsDT.Columns.Add(New DataColumn("TotalVisitors", GetType(Integer)))
                    visitsDT.Columns.Add(New DataColumn("Totals", GetType(Integer)))

                    Dim newRow As DataRow = Nothing

                    'Line chart should only increment by one, as one return row represents one week
                    For weekInterval As Integer = 0 To weekCount - 1
                        ' Weeks step by 7 days from startWeek. The query window is from
                        ' baseInterval up to baseInterval plus 7 days, so a visit arriving at
                        ' midnight on Monday belongs to the new week. EndDate shows the Sunday six
                        ' days on.
                        baseInterval = startWeek.AddDays(weekInterval * 7)
                        Dim endOfWeek As DateTime = baseInterval.AddDays(6)

                        'Gets specific values of information per visit and sees if visitor matches other queries.
                        Using dbCommand As DbCommand = Common.GetNewCommand(600)
                            ' This uses the same query and filters as the monthly report; only the
                            ' date window differs.
                            Dim strSQL As String = "SELECT COUNT (DISTINCT PeopleByVisit.Person_ID) AS VisitorCount FROM Visit " &
                                     "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                     "JOIN Person on Person.ID = PeopleByVisit.Person_ID " &
                                     "WHERE PeopleByVisit.Person_ID IN " &
                                         "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                         "    FROM Visit JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID) " &
                                     "AND Arrival >= @StartDate AND Arrival < @EndDate "

                            If visitStatus >= 0 Then
                                strSQL &= "AND Visit.Status = @VisitStatus "
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", DbDataType.Int, visitStatus))
                            End If
                            If String.IsNullOrWhiteSpace(givenName) = False Then
                                strSQL &= "AND Person.GivenName LIKE @GivenName "
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 52, "%" & givenName & "%"))
                            End If
                            If String.IsNullOrWhiteSpace(surname) = False Then
                                strSQL &= "AND Person.Surname LIKE @Surname "
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 52, "%" & surname & "%"))
                            End If

                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, baseInterval))
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, baseInterval.AddDays(7)))

                            dbCommand.CommandText = strSQL
                            dbCommand.Connection = dbConnection

                            Using dataReader As DbDataReader = dbCommand.ExecuteReader
                                If dataReader.HasRows Then
                                    If dataReader.Read Then

                                        newRow = visitsDT.NewRow

                                        newRow("StartDate") = baseInterval
                                        newRow("EndDate") = endOfWeek
                                        newRow("TotalVisitors") = dataReader("VisitorCount")
                                        ' This is a running sum of weekly counts, so someone
                                        ' visiting in several weeks is added once per week.
                                        totals += CInt(dataReader("VisitorCount"))
                                        newRow("Totals") = totals

                                        visitsDT.Rows.Add(newRow)
                                    End If
                                End If
                            End Using
                        End Using
                    Next

                Case 4 'Based on Persons and arival times
                    ' Type 4 builds every column itself, including Value, which stays DBNull on
                    ' every row when no optional field is given. Status is a String because it
                    ' holds resource text, not the stored number.
                    visitsDT.Columns.Add(New DataColumn("Surname", GetType(String)))
                    visitsDT.Columns.Add(New DataColumn("MiddleName", GetType(String)))
                    visitsDT.Columns.Add(New DataColumn("GivenName", GetType(String)))
                    visitsDT.Columns.Add(New DataColumn("PersonName", GetType(String)))
                    visitsDT.Columns.Add(New DataColumn("Arrival", GetType(DateTime)))
                    visitsDT.Columns.Add(New DataColumn("Departure", GetType(DateTime)))
                    visitsDT.Columns.Add(New DataColumn("Status", GetType(String)))
                    visitsDT.Columns.Add(New DataColumn("Value", GetType(String)))

                    Dim newRow As DataRow = Nothing

                    'Gets specific values of information per visit and sees if visitor matches other queries.
                    Using dbCommand As DbCommand = Common.GetNewCommand(600)
                        ' {0} is left in place here and filled with GetPersonName's expression
                        ' only when CommandText is set, after the rest of the SQL has been
                        ' appended. A literal brace added to strSQL before that point would break
                        ' that String.Format.
                        Dim strSQL As String = "SELECT Person.Surname, Person.MiddleName, Person.GivenName, {0} AS PersonName, Visit.Arrival, Visit.Departure, Visit.[Status] "
                        If reportOptionalField IsNot Nothing Then strSQL &= ", PersonOptionalFields.Value "

                        strSQL &= "FROM Visit " &
                                     "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                     "JOIN Person on Person.ID = PeopleByVisit.Person_ID "

                        ' The optional field is matched inside the LEFT OUTER JOIN condition
                        ' rather than in WHERE. A person with no value for that field still
                        ' appears, with a null Value; moving the test into WHERE would drop such
                        ' people.
                        If reportOptionalField IsNot Nothing Then
                            strSQL &= "LEFT OUTER JOIN PersonOptionalFields ON " &
                                         "Person.ID = PersonOptionalFields.Person_ID AND PersonOptionalFields.OptionalField_ID = @OptionalField_ID "
                            dbCommand.Parameters.Add(Common.CreateParameterCheckValue("@OptionalField_ID", DbDataType.UniqueIdentifier, reportOptionalField.ID))
                        End If

                        ' Both Arrival and Departure must fall inside the range. A visit that
                        ' started before startDate or departs after endDate is left out, unlike in
                        ' the weekly and monthly counts.
                        strSQL &= "WHERE Arrival >= @StartDate AND Departure <= @EndDate "
                        If visitStatus >= 0 Then
                            strSQL &= "AND Visit.Status = @VisitStatus "
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", DbDataType.Int, visitStatus))
                        End If
                        If String.IsNullOrWhiteSpace(givenName) = False Then
                            strSQL &= "AND Person.GivenName LIKE @GivenName "
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 52, "%" & givenName & "%"))
                        End If
                        If String.IsNullOrWhiteSpace(surname) = False Then
                            strSQL &= "AND Person.Surname LIKE @Surname "
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 52, "%" & surname & "%"))
                        End If

                        ' Each visit's people stay together, ordered by surname and then given
                        ' name.
                        strSQL &= "ORDER BY Visit.Arrival, Visit.ID, Person.Surname, Person.GivenName"

                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))

                        dbCommand.CommandText = String.Format(strSQL, GetPersonName(printMiddleName))
                        dbCommand.Connection = dbConnection

                        Using dataReader As DbDataReader = dbCommand.ExecuteReader
                            If dataReader.HasRows Then
                                Do While (dataReader.Read())

                                    newRow = visitsDT.NewRow

                                    newRow("Surname") = dataReader("Surname")
                                    newRow("MiddleName") = dataReader("MiddleName")
                                    newRow("GivenName") = dataReader("GivenName")
                                    newRow("PersonName") = dataReader("PersonName")
                                    ' Times are converted back from UTC for display, mirroring the
                                    ' conversion applied to the parameters.
                                    newRow("Arrival") = Utils.ConvertDateFromUTCDate(CType(dataReader("Arrival"), DateTime))
                                    newRow("Departure") = Utils.ConvertDateFromUTCDate(CType(dataReader("Departure"), DateTime))
                                    ' The stored integer is cast to VisitStatus and replaced by
                                    ' that value's resource text.
                                    newRow("Status") = Utils.GetEnumResource(CType(CType(dataReader("Status"), Integer), VisitStatus))
                                    ' Value is read only when the column was selected. Reading it
                                    ' otherwise would fail, because the SELECT does not include
                                    ' it.
                                    If reportOptionalField IsNot Nothing Then newRow("Value") = dataReader("Value")

                                    visitsDT.Rows.Add(newRow)

                                Loop
                            End If
                        End Using
                    End Using
            End Select
        End Using

        Return visitsDT
    End Function

    ''' <summary>
    ''' Fills two tables in one DataSet for the given site. EPlexDoors holds the doors that are not
    ''' deleted, in door groups that are not deleted. EPlexPeople holds one row for each credential,
    ''' group, time zone and door combination that grants access. Both tables carry Door_ID and
    ''' Door_Name, so a caller can match people to doors. When AllDoors is False, both queries are
    ''' narrowed to the IDs in DoorIDs.
    ''' </summary>
    Friend Shared Function EPlexDoorAccess(ByVal SiteID As Guid, ByVal DoorIDs As List(Of Guid), ByVal AllDoors As Boolean) As DataSet

        If DatabaseState.CanConnect = False Then Return Nothing

        Dim dsReport As New DataSet

        Using dbConnection As DbConnection = Common.GetNewConnection(True)

            Try
                ' The open is done inline here. A failure is logged, CanConnect is set to False so
                ' later report calls return Nothing at their first check, and Nothing is returned.
                dbConnection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Return Nothing
            End Try

            ' Doors are tied to the site through their DoorGroup, so the site test is on
            ' DG.Site_ID.
            Using dbCommand As DbCommand = Common.GetNewCommand("SELECT EPD.ID AS Door_ID, EPD.Name AS Door_Name " &
                                                                "FROM DoorGroup DG " &
                                                                " INNER JOIN EPlexDoor EPD ON EPD.DoorGroup_ID = DG.ID " &
                                                                "WHERE DG.Deleted = 0 AND EPD.Deleted = 0 AND DG.Site_ID = @Site_ID ",
                                                                dbConnection, 90)

                dbCommand.Parameters.Add(Common.CreateParameterCheckValue("@Site_ID", DbDataType.UniqueIdentifier, SiteID))

                If AllDoors = False Then

                    ' The door filter is appended as a bracketed OR chain with one numbered
                    ' parameter per ID. For example, two IDs give "AND (EPD.ID = @Door_ID0 OR
                    ' EPD.ID = @Door_ID1 )". The brackets keep the OR from overriding the site and
                    ' Deleted conditions before it.
                    dbCommand.CommandText &= "AND ("
                    For i As Integer = 0 To DoorIDs.Count - 1 Step 1

                        Dim doorParam As String = String.Format("@Door_ID{0}", i)

                        If i = 0 Then
                            dbCommand.CommandText &= String.Format("EPD.ID = {0} ", doorParam)
                        Else
                            dbCommand.CommandText &= String.Format("OR EPD.ID = {0} ", doorParam)
                        End If

                        dbCommand.Parameters.Add(Common.CreateParameterCheckValue(doorParam, DbDataType.UniqueIdentifier, DoorIDs(i)))

                    Next
                    dbCommand.CommandText &= ")"

                End If

                ' ORDER BY is appended last, after the optional door filter, so the clause order
                ' is valid in both branches.
                dbCommand.CommandText &= "ORDER BY EPD.Name "

                Using dataAdapter As DbDataAdapter = Common.GetNewDataAdapter(dbCommand, ReportTimeout)
                    ' Filling with a table name puts these rows in a table named EPlexDoors inside
                    ' dsReport, beside the EPlexPeople table filled later.
                    dataAdapter.Fill(dsReport, "EPlexDoors")
                End Using

            End Using

            ' Access is traced from credential to person, to the credential's groups at each site,
            ' to each group's access levels, and from there to time zone and door. The csg join
            ' requires the group assignment to be for the same site as the credential's site
            ' settings. Person_Name is built in SQL from given name and surname only. Access
            ' levels whose TimeZone_ID equals the fixed GUID in the WHERE clause are excluded.
            Using dbCommand As DbCommand = Common.GetNewCommand("SELECT CSBS.Site_ID, CONCAT(Person.GivenName, ' ', Person.Surname) AS Person_Name, " &
                                                                    "Cred.Number, GP.Name AS Group_Name , TZ.Name AS TimeZone_Name, " &
                                                                    "TZ.ID AS TimeZone_ID, EPD.Name AS Door_Name, EPD.ID AS Door_ID " &
                                                                "FROM [Credential] Cred " &
                                                                "INNER JOIN PersonCredentials PC ON PC.Credential_ID = Cred.ID " &
                                                                "INNER JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = Cred.ID " &
                                                                "INNER JOIN [CredentialSiteGroups] csg on csg.Credential_ID = Cred.ID AND csg.Site_ID = csbs.Site_ID " &
                                                                "INNER JOIN Person ON Person.ID = PC.Person_ID " &
                                                                "INNER JOIN EPlexGroupAccessLevel EPGAL ON EPGAL.Group_ID = csg.Group_ID " &
                                                                "INNER JOIN [Group] GP ON GP.ID = csg.Group_ID " &
                                                                "INNER JOIN TimeZone TZ ON TZ.ID = EPGAL.TimeZone_ID " &
                                                                "INNER JOIN EPlexDoor EPD ON EPD.ID = EPGAL.EPlexDoor_ID " &
                                                                "WHERE Person.Deleted = 0 AND Cred.Deleted = 0 " &
                                                                "AND EPGAL.TimeZone_ID != '846E966E-0000-0000-0000-0000846E966E' " &
                                                                "AND EPGAL.Site_ID = @Site_ID ",
                                                                dbConnection, 90)

                ' The site test here is on the access level's Site_ID, not on the door group as in
                ' the first query.
                dbCommand.Parameters.Add(Common.CreateParameterCheckValue("@Site_ID", DbDataType.UniqueIdentifier, SiteID))

                ' The same door filter and parameter names are rebuilt on this new command, since
                ' parameters belong to a single command. No ORDER BY is added, so the row order of
                ' EPlexPeople is not defined by the query.
                If AllDoors = False Then

                    dbCommand.CommandText &= "AND ("
                    For i As Integer = 0 To DoorIDs.Count - 1 Step 1

                        Dim doorParam As String = String.Format("@Door_ID{0}", i)

                        If i = 0 Then
                            dbCommand.CommandText &= String.Format("EPD.ID = {0} ", doorParam)
                        Else
                            dbCommand.CommandText &= String.Format("OR EPD.ID = {0} ", doorParam)
                        End If

                        dbCommand.Parameters.Add(Common.CreateParameterCheckValue(doorParam, DbDataType.UniqueIdentifier, DoorIDs(i)))

                    Next
                    dbCommand.CommandText &= ")"

                End If

                Using dataAdapter As DbDataAdapter = Common.GetNewDataAdapter(dbCommand, ReportTimeout)
                    dataAdapter.Fill(dsReport, "EPlexPeople")
                End Using

            End Using

        End Using

        Return dsReport

    End Function

    ''' <summary>
    ''' Runs only when the current thread's principal is a ValvivioPrincipal; otherwise returns
    ''' Nothing. Rows are limited to the sites listed for that principal and its session in
    ''' ValvivioPrincipalWorkingSites.
    ''' </summary>
    Friend Shared Function EPlexLowBatteries() As DataSet

        If DatabaseState.CanConnect = False Then Return Nothing

        ' The principal supplies both the ID and the SessionID that select the working-site rows
        ' below.
        Dim ValvivioPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If ValvivioPrincipal Is Nothing Then Return Nothing

        Dim dsReport As New DataSet

        Using dbConnection As DbConnection = Common.GetNewConnection(True)
            Try
                dbConnection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Return Nothing
            End Try

            ' WITH(NOLOCK) on each table reads without shared locks, so the query does not wait on
            ' writers but can see uncommitted rows. Only doors that are not deleted, are wireless,
            ' have a Gateway_ID and have a BatteryStatus of 2 or more are returned. The result has
            ' one row per door for each matching working-site row.
            Using dbCommand As DbCommand = Common.GetNewCommand("SELECT EPlexDoor.Name, EPlexDoor.LockModel, DeviceStatus.BatteryStatus, DoorGroup.ID AS DG_ID, DoorGroup.Name AS DGName, Site.ID AS Site_ID, Site.Name AS SiteName FROM EPlexDoor WITH(NOLOCK) INNER JOIN DeviceStatus WITH(NOLOCK) ON DeviceStatus.Device_ID = EPlexDoor.ID INNER JOIN DoorGroup WITH(NOLOCK) ON DoorGroup.ID = EPlexDoor.DoorGroup_ID INNER JOIN Site WITH(NOLOCK) ON Site.ID = DoorGroup.Site_ID INNER JOIN ValvivioPrincipalWorkingSites WITH(NOLOCK) ON ValvivioPrincipalWorkingSites.Site_ID = DoorGroup.Site_ID WHERE EPlexDoor.Deleted = 0 And EPlexDoor.IsWireless = 1 And DeviceStatus.BatteryStatus >= 2 And Gateway_ID IS NOT NULL AND ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID", dbConnection, 90)
                ' Both GUID parameters are sized 16, the byte length of a Guid.
                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, ValvivioPrincipal.ID))
                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, ValvivioPrincipal.SessionID))

                Using dataAdapter As DbDataAdapter = Common.GetNewDataAdapter(dbCommand, ReportTimeout)
                    ' Rows land in the LockInfo table. DG_ID and Site_ID let callers group locks
                    ' by door group and site.
                    dataAdapter.Fill(dsReport, "LockInfo")
                End Using
            End Using
        End Using

        Return dsReport
    End Function

#End Region

End Class
End Namespace
