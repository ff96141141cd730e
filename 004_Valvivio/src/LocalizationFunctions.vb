' Supplies user functions that Telerik report expressions can call under the "My" namespace. Each
' function turns a raw report field into display text by looking up resources through Utils,
' falling back to the key or truncating where needed. The functions share no state, so they can be
' called in any order.
Imports Telerik.Reporting.Expressions

Public NotInheritable Class LocalizationFunctions

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized string")>
    Public Shared Function Localize(ByVal field As String) As String
        If String.IsNullOrWhiteSpace(field) Then
            Return String.Empty
        End If
        ' If no resource exists for the key, the key itself is returned, so untranslated text
        ' still appears.
        Dim result = Utils.GetResource(field)
        If result Is Nothing Then
            result = field
        End If
        Return result
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns Aurora version")>
    Public Shared Function SoftwareVersion() As String
        ' The "Version" resource acts as a format string whose {0} receives the assembly version.
        Return String.Format(Utils.GetResource("Version"), FileAttributes.AssemblyVersion)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns page number of pages")>
    Public Shared Function ReportPages(ByVal pageNumber As Int32, ByVal numberOfPages As Int32) As String
        ' For example, page 3 of 10 yields "3 ", then the of1 text, then " 10".
        Return String.Format("{0} {1} {2}", pageNumber, Utils.GetResource("of1"), numberOfPages)
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns active or inactive")>
    Public Shared Function ActiveInactive(ByVal field As Boolean) As String
        If field Then
            Return Utils.GetResource("Active")
        Else
            Return Utils.GetResource("Inactive")
        End If
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns date converted from UTC time")>
    Public Shared Function ConvertDateFromUTCDate(ByVal field As Object) As String
        If field Is Nothing Then
            Return Nothing
        Else
            ' SpecifyKind tags the value as UTC without shifting it, so ConvertTimeFromUtc
            ' converts it to the report machine's local zone.
            Dim Date_Utc As DateTime = DateTime.SpecifyKind(CDate(field), DateTimeKind.Utc)
            Return CStr(TimeZoneInfo.ConvertTimeFromUtc(Date_Utc, TimeZoneInfo.Local))
        End If
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns reader direction: In, Out or Unknown")>
    Public Shared Function DirectionInOutUnknown(ByVal field As Object) As String
        If field Is Nothing Then
            Return Utils.GetEnumResource("Unknown")
        ElseIf field = 1 Then
            Return Utils.GetEnumResource("Out")
        Else
            Return Utils.GetEnumResource("In1")
        End If
    End Function

    <FunctionAttribute(Category:="My Functions", Namespace:="My", Description:="Returns localized transaction type")>
    Public Shared Function TransactionType(ByVal field As Integer) As String
        Dim result As String = Utils.GetEnumResource(CType(field, Enums.TransactionType))
        ' A 50-character label becomes 42 characters plus "...", giving 45 in total.
        If result.Length > 45 Then
            result = result.Substring(0, 42) & "..."
        End If
        Return result
    End Function
End Class
