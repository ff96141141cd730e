Imports Telerik.Reporting.Expressions
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

''' <summary>
''' The client's report functions, called from the report layouts' expressions as My.Name(...).
''' The library's LocalizationFunctions holds the ones the library's own reports share
''' (My.Localize, My.ReportPages, My.ActiveInactive, My.ConvertDateFromUTCDate,
''' My.DirectionInOutUnknown).
''' </summary>
Public NotInheritable Class ReportFunctions

#Region " Licences and versions "
    ''' <summary>
    ''' FunctionAttribute with Namespace "My" is what lets Telerik Reporting layout expressions call
    ''' each of these shared functions as My.Name(...). The Description is the text the report
    ''' designer lists for it.
    ''' </summary>
    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns whether Active Directory is licensed")>
    Public Shared Function ADLicense() As Boolean
        ' The result comes from SoftwareRegistration.IsLicensedFor and is looked up again on every
        ' call, so a layout can show or hide items per run.
        Return SoftwareRegistration.IsLicensedFor(LicenseType.ActiveDirectory)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns whether E-Plex features are shown")>
    Public Shared Function EPlexVisible() As Boolean
        Return ApplicationSettings.AppSettings.EPlexVisible
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns Aurora version")>
    Public Shared Function AuroraVersion() As String
        ' The Version resource holds a {0} placeholder for the client's version.
        Return String.Format(CStr(GetResource("Version")), ApplicationSettings.ApplicationVersion)
    End Function
#End Region

#Region " Texts "
    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns a localized string followed by a number")>
    Public Shared Function LocalizeWithNumber(ByVal key As String, ByVal number As Integer) As String
        ' Example: a key whose localized text is "Readers", with number 3, gives "Readers: 3". The
        ' text comes from LocalizationFunctions.Localize rather than GetResource.
        Return String.Format("{0}: {1}", LocalizationFunctions.Localize(key), number)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns Yes or No")>
    Public Shared Function YesNo(ByVal field As Boolean) As String
        Return CStr(GetResource(If(field, "Yes", "No")))
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns Yes, or nothing when false")>
    Public Shared Function YesNothing(ByVal field As Boolean) As String
        ' Unlike YesNo, false gives an empty cell instead of the "No" text.
        If field Then Return CStr(GetResource("Yes"))
        Return String.Empty
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the name, or Not Assigned when there is none")>
    Public Shared Function NotAssigned(ByVal field As String) As String
        ' Null, empty and whitespace-only names all count as none. Any other name is returned
        ' untrimmed. The fallback text comes from the enum resources, under "NotAssigned".
        If String.IsNullOrWhiteSpace(field) Then Return Utils.GetEnumResource("NotAssigned")
        Return field
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the time zone name, or No Access when there is none")>
    Public Shared Function NoAccessTimeZone(ByVal field As String) As String
        ' This uses the same test as NotAssigned, but the fallback is the "NoAccess" resource
        ' text.
        If String.IsNullOrWhiteSpace(field) Then Return CStr(GetResource("NoAccess"))
        Return field
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the value, or Not Used when there is none")>
    Public Shared Function FieldNotUsed(ByVal field As Object) As String
        ' IsEmptyField also counts DBNull and whitespace-only strings as empty, so a null database
        ' column shows "NotUsed". Any other value goes through CStr; for example, the integer 5
        ' gives "5".
        If IsEmptyField(field) Then Return CStr(GetResource("NotUsed"))
        Return CStr(field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns a person's comment")>
    Public Shared Function PersonComment(ByVal field As String) As String
        If String.IsNullOrWhiteSpace(field) Then Return String.Empty
        ' Trim removes leading and trailing whitespace, including line breaks, from the stored
        ' comment. Line breaks inside the comment stay.
        Return field.Trim
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the reader name with its direction")>
    Public Shared Function ReaderName(ByVal name As String, ByVal direction As Object) As String
        ' An empty direction (Nothing, DBNull or a blank string) is passed on as Nothing, so all
        ' three forms get the same direction text. Example: name "Front door" gives "Front door
        ' (direction text)".
        Return String.Format("{0} ({1})", name, LocalizationFunctions.DirectionInOutUnknown(If(IsEmptyField(direction), Nothing, direction)))
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the user name with its identity type")>
    Public Shared Function UserName(ByVal name As String, ByVal identityType As Object) As String
        ' Aurora's own users show their name alone; directory users also show where they come from.
        If IsEmptyField(identityType) OrElse CInt(identityType) = Enums.IdentityType.Valvivio Then Return name
        ' The identity type is compared by its integer value, so it must be convertible by CInt.
        ' For example, a directory identity gives "name (localized member text)".
        Return String.Format("{0} ({1})", name, EnumText(GetType(Enums.IdentityType), identityType))
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the intrusion user number, or Not Assigned")>
    Public Shared Function GroupIntrusionUser(ByVal field As Object) As String
        ' A user number of 0 counts as no value, so it shows Not Assigned just like a missing one.
        ' Any other number is printed as it comes; for example, 12 gives "12".
        If IsEmptyField(field) OrElse CInt(field) = 0 Then Return Utils.GetEnumResource("NotAssigned")
        Return CStr(field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the credential number as shown to users")>
    Public Shared Function CredentialNumber(ByVal field As String) As String
        ' Stored numbers start with a "." marker before the batch: ".00123-0004567".
        If String.IsNullOrEmpty(field) Then Return String.Empty
        ' TrimStart removes every leading dot, not just one: ".00123-0004567" gives
        ' "00123-0004567". A number without the marker is returned unchanged.
        Return field.TrimStart("."c)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the credential's valid period")>
    Public Shared Function CredentialValid(ByVal validFrom As Object, ByVal validTo As Object) As String
        ' "Always" appears only when both ends are empty. If only one end is set, the other shows
        ' blank; for example, a start date with no end gives "start - ".
        If IsEmptyField(validFrom) AndAlso IsEmptyField(validTo) Then Return CStr(GetResource("Always"))
        Return String.Format("{0} - {1}", DateText(validFrom), DateText(validTo))
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the uses left of a limited credential")>
    Public Shared Function CredentialLimited(ByVal limitedUses As Object, ByVal originalLimitedUses As Object) As String
        ' A credential without a use limit shows nothing.
        If IsEmptyField(originalLimitedUses) OrElse CInt(originalLimitedUses) = 0 Then Return String.Empty
        ' Example: 3 uses left of 10 gives "3 / 10". A missing remaining count shows as 0, giving
        ' "0 / 10".
        Return String.Format("{0} / {1}", If(IsEmptyField(limitedUses), 0, CInt(limitedUses)), CInt(originalLimitedUses))
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns who last updated an item and when")>
    Public Shared Function LastUpdateOn(ByVal lastUpdate As Object, ByVal name As String) As String
        ' The stamp goes through LocalizationFunctions.ConvertDateFromUTCDate, so lastUpdate is
        ' treated as UTC. The updater's name follows it after a space.
        Return String.Format("{0}: {1} {2}", GetResource("LastUpdated"), LocalizationFunctions.ConvertDateFromUTCDate(lastUpdate), name)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the holiday's name and when it recurs")>
    Public Shared Function HolidayName(ByVal name As String, ByVal holidayType As Object, ByVal recurrenceMode As Object, ByVal holidayDate As Object,
                                       ByVal recurrenceDay As Object, ByVal recurrenceWeek As Object, ByVal recurrenceMonth As Object) As String
        ' A missing recurrence mode is treated as Once, so the full date is shown through the Case
        ' Else branch.
        Dim mode As Enums.HolidayRecurrenceMode = If(IsEmptyField(recurrenceMode), Enums.HolidayRecurrenceMode.Once, CType(CInt(recurrenceMode), Enums.HolidayRecurrenceMode))
        Dim whenText As String
        Select Case mode
            ' recurrenceDay Mod 7 maps onto DayOfWeek, where 0 is Sunday, so a stored 7 also gives
            ' Sunday. recurrenceMonth must be a month number that GetMonthName accepts.
            ' recurrenceWeek is printed as stored.
            Case Enums.HolidayRecurrenceMode.AnnuallyBasedOnPattern
                ' e.g. "2. Monday, May": the second Monday of May.
                whenText = String.Format("{0}. {1}, {2}", recurrenceWeek,
                                         Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(CType(CInt(recurrenceDay) Mod 7, DayOfWeek)),
                                         Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(CInt(recurrenceMonth)))
            Case Enums.HolidayRecurrenceMode.Annually
                ' The "M" pattern gives month and day with no year. An empty date gives empty
                ' text.
                whenText = If(IsEmptyField(holidayDate), String.Empty, CDate(holidayDate).ToString("M"))
            Case Else
                ' Once, and any mode not matched above, shows the full short date.
                whenText = DateText(holidayDate)
        End Select
        ' Example: name "New Year", in Annually mode, gives "New Year (Holiday type) - mode text:
        ' month day". The holidayType value is printed as it comes.
        Return String.Format("{0} ({1} {2}) - {3}: {4}", name, GetResource("Holiday"), holidayType, Utils.GetEnumResource(mode), whenText)
    End Function
#End Region

#Region " Times "
    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns hours and minutes as a time of day")>
    Public Shared Function FormatTime(ByVal hour As Integer, ByVal minute As Integer) As String
        ' Schedules end at 24:00, which a DateTime cannot hold.
        If hour >= 24 Then Return String.Format("{0:00}:{1:00}", hour, minute)
        Return Date.Today.AddHours(hour).AddMinutes(minute).ToString("t")
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the total time of one day")>
    Public Shared Function DayTotals(ByVal currentDate As Object, ByVal totalTime As Object) As String
        ' The total time is printed through its own ToString, so the data source decides its
        ' format. An empty date leaves a blank between "Total" and the colon.
        Return String.Format("{0} {1}: {2}", GetResource("Total"), DateText(currentDate), totalTime)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns a person's total time")>
    Public Shared Function PersonTotalTime(ByVal personName As String, ByVal totalTime As Object) As String
        Return String.Format("{0} {1}: {2}", GetResource("Total"), personName, totalTime)
    End Function
#End Region

#Region " Counting and filtering "
    ''' <summary>
    ''' Count(My.ActiveGroupCount(Fields.Active)) counts the active groups: an inactive one gives
    ''' Nothing, which Count skips.
    ''' </summary>
    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns 1 for an active group, nothing otherwise")>
    Public Shared Function ActiveGroupCount(ByVal active As Boolean) As Object
        ' An active group returns a boxed 1.
        If active Then Return 1
        Return Nothing
    End Function

    ''' <summary>
    ''' Count(My.VisitCount(Fields.PersonName)) counts the visits with a visitor: a visit without
    ''' one gives Nothing, which Count skips.
    ''' </summary>
    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the visitor of a visit, nothing when there is none")>
    Public Shared Function VisitCount(ByVal personName As String) As Object
        ' A whitespace-only name also counts as having no visitor, so that visit is left out of
        ' the count.
        If String.IsNullOrWhiteSpace(personName) Then Return Nothing
        Return personName
    End Function

    ''' <summary>
    ''' The person information report's group table keeps the groups of its credential row:
    ''' the text of that row's SiteID or CredentialID.
    ''' </summary>
    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the site or credential ID of the credential row")>
    Public Shared Function PersonInformationGroupTableFilter(ByVal dataObject As Telerik.Reporting.Processing.DataItem, ByVal filter As String) As String
        ' Only the exact text "Site" picks SiteID. Any other filter, including Nothing or a
        ' different letter case, picks CredentialID. Convert.ToString turns a null or DBNull value
        ' into an empty string.
        Select Case filter
            Case "Site"
                Return Convert.ToString(dataObject("SiteID"))
            Case Else
                Return Convert.ToString(dataObject("CredentialID"))
        End Select
    End Function
#End Region

#Region " Enumerations "
    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized AES key length")>
    Public Shared Function AESKeyLength(ByVal field As Object) As String
        ' Every enum function from here on goes through EnumText: the stored number becomes a
        ' member of the named enum, and that member's localized text is returned. An empty field
        ' gives an empty string.
        Return EnumText(GetType(Enums.AESKeyLength), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized anti-passback mode")>
    Public Shared Function AntiPassbackMode(ByVal field As Object) As String
        Return EnumText(GetType(Enums.AntiPassbackMode), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized battery status")>
    Public Shared Function BatteryStatusType(ByVal field As Object) As String
        Return EnumText(GetType(BatteryStatus), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized credential type")>
    Public Shared Function CredentialType(ByVal field As Object) As String
        Return EnumText(GetType(Enums.CredentialType), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized direction")>
    Public Shared Function Direction(ByVal field As Object) As String
        Return EnumText(GetType(Enums.Direction), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized door operation mode")>
    Public Shared Function DoorOperationMode(ByVal field As Object) As String
        Return EnumText(GetType(Enums.DoorOperationMode), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized E-Plex door function")>
    Public Shared Function EPlexDoorFunctionType(ByVal field As Object) As String
        Return EnumText(GetType(FunctionType), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized holiday recurrence")>
    Public Shared Function HolidayRecurrenceMode(ByVal field As Object) As String
        Return EnumText(GetType(Enums.HolidayRecurrenceMode), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized IOCB rule mode")>
    Public Shared Function IOCBRuleMode(ByVal field As Object) As String
        Return EnumText(GetType(Enums.IOCBRuleMode), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized input operator")>
    Public Shared Function InputOperator(ByVal field As Object) As String
        Return EnumText(GetType(Enums.InputOperator), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized input schedule mode")>
    Public Shared Function InputScheduleMode(ByVal field As Object) As String
        ' The function name and its enum type differ here: InputScheduleMode reads
        ' InputTimeZoneMode. Likewise, LockModel reads EPlexLocks and ScheduleType reads
        ' ScheduleTypes.
        Return EnumText(GetType(InputTimeZoneMode), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized E-Plex lock model")>
    Public Shared Function LockModel(ByVal field As Object) As String
        Return EnumText(GetType(EPlexLocks), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized object type")>
    Public Shared Function ObjectType(ByVal field As Object) As String
        ' The log keeps the member's name (ObjectType.ToString), as the system log search compares it.
        If IsEmptyField(field) Then Return String.Empty
        Dim value As Enums.ObjectType
        ' Unlike EnumText, this field holds a member name, which TryParse turns into the member.
        ' TryParse also accepts a numeric string. A text that parses to no value is shown exactly
        ' as stored.
        If [Enum].TryParse(CStr(field), value) Then Return Utils.GetEnumResource(value)
        Return CStr(field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized panel communication type")>
    Public Shared Function PanelCommunicationType(ByVal field As Object) As String
        Return EnumText(GetType(Enums.PanelCommunicationType), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized panel type")>
    Public Shared Function PanelType(ByVal field As Object) As String
        Return EnumText(GetType(Enums.PanelType), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized Present3 mode")>
    Public Shared Function Present3Mode(ByVal field As Object) As String
        Return EnumText(GetType(Enums.Present3Mode), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized schedule type")>
    Public Shared Function ScheduleType(ByVal field As Object) As String
        Return EnumText(GetType(ScheduleTypes), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized anti-passback reset time")>
    Public Shared Function SiteResetAntiPassback(ByVal field As Object) As String
        Return EnumText(GetType(ResetAntiPassback), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized system log action")>
    Public Shared Function SystemTransactionType(ByVal field As Object) As String
        Return EnumText(GetType(Enums.SystemTransactionType), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized time zone mode")>
    Public Shared Function TimeZoneMode(ByVal field As Object) As String
        Return EnumText(GetType(Enums.TimeZoneMode), field)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized user type")>
    Public Shared Function UserType(ByVal field As Object) As String
        ' The site setup report passes each user's role name (Master, Administrator) or no value.
        If IsEmptyField(field) Then Return String.Empty
        ' The field must be the name of a UserType member. Enum.Parse is case-sensitive here and
        ' throws for any other name.
        Return Utils.GetEnumResource(CType([Enum].Parse(GetType(Enums.UserType), CStr(field)), [Enum]))
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized visit status")>
    Public Shared Function VisitStatus(ByVal field As Object) As String
        Return EnumText(GetType(Enums.VisitStatus), field)
    End Function
#End Region

#Region " Images "
    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns the picture shown for a person without a photo")>
    Public Shared Function DefaultImage() As System.Drawing.Image
        ' The picture is loaded from the assembly's resources by pack URI on every call. Each call
        ' returns a new System.Drawing.Image, which is the image type report picture items take.
        Dim info = System.Windows.Application.GetResourceStream(New Uri("pack://application:,,,/Aurora;component/Resources/Images/StatusPersonLastSeen.png"))
        Return System.Drawing.Image.FromStream(info.Stream)
    End Function
#End Region

#Region " Helpers "
    Private Shared Function IsEmptyField(ByVal field As Object) As Boolean
        ' Three kinds of value count as empty: Nothing, DBNull from the data source, and a string
        ' holding only whitespace. Numbers such as 0 do not count, which is why GroupIntrusionUser
        ' and CredentialLimited test for 0 themselves.
        Return field Is Nothing OrElse IsDBNull(field) OrElse (TypeOf field Is String AndAlso String.IsNullOrWhiteSpace(CStr(field)))
    End Function

    ''' <summary>
    ''' The localized text of the member of enumType whose value the field holds; empty for no value.
    ''' </summary>
    Private Shared Function EnumText(ByVal enumType As Type, ByVal field As Object) As String
        If IsEmptyField(field) Then Return String.Empty
        ' Enum.ToObject takes the numeric value, so a stored 2 becomes the member whose value is
        ' 2. A number with no matching member keeps the number itself as its name for the lookup.
        Return Utils.GetEnumResource(CType([Enum].ToObject(enumType, field), [Enum]))
    End Function

    Private Shared Function DateText(ByVal field As Object) As String
        If IsEmptyField(field) Then Return String.Empty
        ' CDate accepts a Date or a date string. ToShortDateString formats the date with the
        ' current culture's short date pattern.
        Return CDate(field).ToShortDateString
    End Function
#End Region

End Class
