' Gathers shared helpers: lazily created resource managers, a text lookup that tries the default,
' data-validation and UI resources in turn, enum display text drawn from
' LocalizedDescriptionAttribute, CSV output, local and UTC date conversion, and byte and MAC
' formatting. ExtensionMethods adds SecureString conversions, a byte-wise maximum over eight-byte
' row versions and file-name cleaning. LocalizedDescriptionAttribute turns its resource key into
' text on the first read of Description, and GetEnumResource(Enum) relies on that. ErrorManagement
' writes messages to the Windows event log under a shared log name. FileAttributes caches the
' assembly title and version.
Imports System.Reflection
Imports System.Resources
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.IO.Path
Imports System.Collections.Generic
Imports System.Text
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Runtime.CompilerServices

Public Class Utils

    ''' <summary>
    ''' Each manager is created on the first read of its property and reused after that.
    ''' </summary>
    Private Shared _defaultResourceManager As ResourceManager
    Private Shared _enumResourceManager As ResourceManager
    Private Shared _dataValidationResourceManager As ResourceManager
    Private Shared _uiResourceManager As ResourceManager

    Public Shared ReadOnly Property DefaultResourceManager As ResourceManager
        Get
            If _defaultResourceManager Is Nothing Then
                ' The base name and the executing assembly locate the embedded resources.
                ' GetString on the result returns Nothing for a key it lacks.
                _defaultResourceManager = New ResourceManager("Valvivio.Resource", Assembly.GetExecutingAssembly())
            End If
            Return _defaultResourceManager
        End Get
    End Property

    Public Shared ReadOnly Property EnumResourceManager As ResourceManager
        Get
            If _enumResourceManager Is Nothing Then
                _enumResourceManager = New ResourceManager("Valvivio.EnumResource", Assembly.GetExecutingAssembly())
            End If
            Return _enumResourceManager
        End Get
    End Property

    Public Shared ReadOnly Property DataValidationResourceManager As ResourceManager
        Get
            If _dataValidationResourceManager Is Nothing Then
                _dataValidationResourceManager = New ResourceManager("Valvivio.DataValidation", Assembly.GetExecutingAssembly())
            End If
            Return _dataValidationResourceManager
        End Get
    End Property

    Public Shared ReadOnly Property UIResourceManager As ResourceManager
        Get
            If _uiResourceManager Is Nothing Then
                _uiResourceManager = New ResourceManager("Valvivio.UIResource", Assembly.GetExecutingAssembly())
            End If
            Return _uiResourceManager
        End Get
    End Property

    Public Shared Function ValidateEmailAddresses(ByVal str As String) As Boolean

        Dim sepValue = If(str.Contains(","), ","c, ";"c)

        Dim emailList As String() = str.Split(sepValue)
        ' The pattern is read by the key emailRegPattern, and the Regex is rebuilt on every call.
        Dim pattern As String = RegularExpressionResources.GetString("emailRegPattern")

        Dim emailRegex As New Regex(pattern)

        ' Split always returns at least one element, so an empty string is tested as one empty
        ' entry.
        If emailList.Count > 0 Then

            For Each email As String In emailList
                ' The method returns False at the first entry that fails and True only when every
                ' entry matches.
                If Not (emailRegex.IsMatch(email)) Then
                    Return False
                End If
            Next
        End If

        Return True
    End Function

    Private Shared Function SecureStringToString(ByVal value As SecureString) As String

        ' The text is copied into an unmanaged BSTR and then read back as a managed string. The
        ' Finally frees the BSTR even if the read throws. ToUnsecureString below does the same but
        ' zeroes the buffer before freeing it.
        Dim valuePtr = Marshal.SecureStringToBSTR(value)

        Try
            Return Marshal.PtrToStringBSTR(valuePtr)
        Finally
            Marshal.FreeBSTR(valuePtr)
        End Try

    End Function

    Public Shared Function GetResource(ByVal value As String) As String

        ' Looks in all resource managers for a given string
        Return GetResource(value, Threading.Thread.CurrentThread.CurrentUICulture)

    End Function

    Public Shared Function GetResource(ByVal value As String, ByVal culture As Globalization.CultureInfo) As String

        ' Looks in all resource managers for a given string

        Dim result As String

        ' The search order is default, then data validation, then UI, and the first non-empty text
        ' wins. A key found in both the default and UI resources gives the default text. An empty
        ' resource counts as missing, and the enum resources are never searched.
        result = DefaultResourceManager.GetString(value, culture)

        If String.IsNullOrEmpty(result) Then
            result = DataValidationResourceManager.GetString(value, culture)
        End If

        If String.IsNullOrEmpty(result) Then
            result = UIResourceManager.GetString(value, culture)
        End If

        ' When all three lookups miss, this is whatever the UI lookup returned, normally Nothing.
        Return result

    End Function

    Public Shared Function GetEnumResource(ByVal value As String) As String

        ' Looks in enum resource manager
        Return GetEnumResource(value, Threading.Thread.CurrentThread.CurrentUICulture)

    End Function

    ''' <summary>
    ''' Only the enum resources are searched, so keys held in the other managers are not found here.
    ''' </summary>
    Public Shared Function GetEnumResource(ByVal value As String, ByVal culture As Globalization.CultureInfo) As String

        Return EnumResourceManager.GetString(value, culture)

    End Function

    Public Shared Function GetEnumResource(ByVal enumerator As [Enum]) As String

        Dim enumType = enumerator.GetType()
        ' The field is found by the ToString name. A value outside the members, such as CType(9,
        ' BatteryStatus), gives "9", which has no field, so the method returns String.Empty.
        Dim fi As FieldInfo = enumType.GetField(enumerator.ToString())

        If fi IsNot Nothing Then

            ' Only the first attribute is used, although the attribute allows several. Reading
            ' Description resolves the key through its resource class. A missing resource makes it
            ' Nothing, so the member name is returned instead.
            Dim aryLocalizedDescriptionAttributes = DirectCast(fi.GetCustomAttributes(GetType(LocalizedDescriptionAttribute), False), LocalizedDescriptionAttribute())
            Return If(aryLocalizedDescriptionAttributes.Length > 0 AndAlso Not String.IsNullOrEmpty(aryLocalizedDescriptionAttributes(0).Description), aryLocalizedDescriptionAttributes(0).Description, enumerator.ToString())

        End If

        Return String.Empty

    End Function

    Public Shared Function GetDataValidationResource(ByVal value As String) As String

        Return DataValidationResourceManager.GetString(value, Threading.Thread.CurrentThread.CurrentUICulture)

    End Function

    Public Shared Function EnumToDataTable(ByVal enumType As Type) As DataTable

        Dim returnTable As New DataTable
        ' The Value column takes the enum's underlying type, Integer for the enums shown, so rows
        ' bind as numbers.
        returnTable.Columns.Add("Value", [Enum].GetUnderlyingType(enumType))
        returnTable.Columns.Add("Description", GetType(String))

        ' GetNames includes aliases, so each alias adds its own row with a repeated value. The
        ' description is looked up by member name in the enum resources, not through the attribute
        ' key.
        For Each value As String In [Enum].GetNames(enumType)
            returnTable.Rows.Add([Enum].Parse(enumType, value), GetEnumResource(value))
        Next

        Return returnTable

    End Function

    ''' <summary>
    ''' Serializes a datatable as a CSV.
    ''' </summary>
    Public Shared Sub WriteDataTable(ByVal sourceTable As DataTable, _
                                     ByVal writer As TextWriter, _
                                     ByVal includeHeaders As Boolean, _
                                     ByVal headerValues As IEnumerable(Of String), _
                                     Optional ByVal flushWriter As Boolean = True)

        If includeHeaders Then

            ' Header values are joined as given, without the quoting applied to data rows.
            writer.WriteLine(String.Join(",", headerValues))

        End If

        Dim fields As IEnumerable(Of String) = Nothing

        ' We have to wrap the data entries in quotes to account for the presence of commas.
        ' As quotes will cause problems when parsing the file, we also double them up in the data
        For Each row As DataRow In sourceTable.Rows

            ' Each cell is quoted; for example, He said "hi", ok becomes "He said ""hi"", ok". A
            ' DBNull cell writes as "". The lazy Select runs when String.Join enumerates it.
            fields = row.ItemArray.Select(Function(obj) ReplaceQuotes(obj.ToString()))
            writer.WriteLine(String.Join(",", fields))

        Next

        ' The writer is flushed but never closed, so the caller keeps ownership. Passing False
        ' lets the caller batch several tables before one flush.
        If flushWriter Then

            writer.Flush()

        End If

    End Sub

    Private Shared Function ReplaceQuotes(ByVal value As String) As String

        Return """" + value.Replace("""", """""") + """"

    End Function

    Public Shared Function ConvertDateToUTCDate(ByVal dateToConvert As DateTime) As DateTime

        'Method used to convert a datetime to its UTC equivalent

        Dim localDateTime As DateTime = DateTime.SpecifyKind(dateToConvert, DateTimeKind.Local)
        Dim utcDateTime As DateTime = TimeZoneInfo.ConvertTimeToUtc(localDateTime, TimeZoneInfo.Local)

        Return utcDateTime

    End Function

    Public Shared Function ConvertDateFromUTCDate(ByVal dateToConvert As DateTime) As DateTime

        'Method used to convert a UTC datetime to its local equivalent.

        Dim utcDateTime As DateTime = DateTime.SpecifyKind(dateToConvert, DateTimeKind.Utc)
        Dim localDateTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcDateTime, TimeZoneInfo.Local)

        Return localDateTime

    End Function

    Public Shared Function ReverseBytes(ByVal inArray As Byte()) As Object
        ' The caller's array is reversed in place and the same array is returned as Object;
        ' {1,2,3} becomes {3,2,1}. A Nothing input throws.
        Array.Reverse(inArray)

        Return inArray

    End Function

    Public Shared Function FormatMAC(ByVal MAC As String) As String

        ' A colon is added after every two characters and trailing colons are trimmed.
        ' "001A2B3C4D5E" becomes "00:1A:2B:3C:4D:5E", and an odd length such as "ABC" gives
        ' "AB:C".
        Return Regex.Replace(MAC, "(.{2})", "$1:").TrimEnd(":"c)

    End Function

End Class

''' <summary>
''' Extension Methods for common concepts
''' </summary>
Public Module ExtensionMethods

    ''' <summary>
    ''' Converts a SecureString to a String
    ''' </summary>
    <Extension()>
    Public Function ToUnsecureString(ByVal sender As SecureString) As String

        If sender Is Nothing Then

            Return Nothing

        End If

        ' Starting at Zero keeps the Finally's pointer defined if the copy fails.
        Dim valuePtr As IntPtr = IntPtr.Zero

        Try

            valuePtr = Marshal.SecureStringToBSTR(sender)
            Return Marshal.PtrToStringBSTR(valuePtr)

        Finally

            ' Zeroing before freeing clears the unmanaged plain-text copy. The returned managed
            ' string remains in memory.
            Marshal.ZeroFreeBSTR(valuePtr)

        End Try

    End Function

    ''' <summary>
    ''' Converts a String to a SecureString
    ''' </summary>
    <Extension()>
    Public Function ToSecureString(ByVal sender As String) As SecureString

        If sender Is Nothing Then

            Return Nothing

        End If

        ' The characters are copied one at a time. The result is not made read-only, so callers
        ' can still append to it. An empty string gives an empty SecureString.
        Dim result = New SecureString()

        For Each character As Char In sender

            result.AppendChar(character)

        Next

        Return result

    End Function


    ''' <summary>
    ''' Used to get maximum byte array among the enumerables
    ''' </summary>
    <Extension()>
    Function Max(ByVal source As EnumerableRowCollection(Of Object)) As Object

        ' The arrays are compared as eight-byte values, byte by byte from index 0.
        ' {0,0,0,0,0,0,1,5} beats {0,0,0,0,0,0,0,255} at index 6. Each element must be a Byte() of
        ' at least eight bytes. An empty source returns the starting array of eight zeros.
        If GetType(Byte()) Is GetType(Byte()) Then

            Dim arrayResult As Byte() = {0, 0, 0, 0, 0, 0, 0, 0}

            For Each row As Byte() In source

                For i = 0 To 7

                    If row(i) > arrayResult(i) Then

                        ' The winning row's own array is kept rather than a copy.
                        arrayResult = row
                        Exit For

                    ElseIf row(i) < arrayResult(i) Then
                        Exit For

                    End If

                Next

            Next

            Return arrayResult

        Else

            Return source.Cast(Of Long).Max()

        End If

    End Function

    <Extension()>
    Function Max(ByVal source As IEnumerable(Of DataRow)) As Object

        If GetType(Byte()) Is GetType(Byte()) Then

            Dim arrayResult As Byte() = {0, 0, 0, 0, 0, 0, 0, 0}

            ' Rows without an Original version, such as newly added rows, and rows whose original
            ' RowVersion is DBNull are skipped. The remaining values are compared as in the
            ' overload above, and a missing RowVersion column throws.
            For Each row As Byte() In From r In source Where r.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(r.Item("RowVersion", DataRowVersion.Original)) Select r.Item("RowVersion", DataRowVersion.Original)

                For i = 0 To 7

                    If row(i) > arrayResult(i) Then

                        arrayResult = row
                        Exit For

                    ElseIf row(i) < arrayResult(i) Then
                        Exit For

                    End If

                Next

            Next

            Return arrayResult

        Else

            Dim rowVersions = From r In source Where r.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(r.Item("RowVersion", DataRowVersion.Original)) Select DirectCast(r.Item("RowVersion", DataRowVersion.Original), Long)
            Return If(rowVersions.Count > 0, rowVersions.Max(), -1L)

        End If

    End Function

    <Extension()>
    Public Function FilenameFriendly(sender As String) As String

        Dim returnString = New StringBuilder()

        For Each character As Char In sender

            ' GetInvalidFileNameChars returns a fresh array on each call. On Windows, "a/b:c"
            ' becomes "abc". A Nothing input throws when the loop starts.
            If Not Path.GetInvalidFileNameChars().Contains(character) Then

                returnString.Append(character)

            End If

        Next

        Return returnString.ToString()

    End Function

End Module

''' <summary>
''' The constructor's description is a resource key. The Description getter below replaces it with
''' localized text.
''' </summary>
<AttributeUsage(AttributeTargets.All, Inherited:=False, AllowMultiple:=True)> _
Public Class LocalizedDescriptionAttribute
    Inherits DescriptionAttribute

    Private ReadOnly _resourcesType As Type
    Private _isLocalized As Boolean

    Public Sub New(ByVal description As String, ByVal resourcesType As Type)

        MyBase.New(description)
        _resourcesType = resourcesType

    End Sub

    Public Overrides ReadOnly Property Description As String
        Get


            ' The lookup runs only once and caches the text in DescriptionValue, so later culture
            ' changes are not reflected in this instance.
            If Not _isLocalized Then

                ' Reflection reads the static ResourceManager and Culture properties of the given
                ' resource class. Culture is usually Nothing, which makes GetString use the
                ' current UI culture. A class lacking these properties throws
                ' MissingMethodException.
                Dim manager As ResourceManager = TryCast(_resourcesType.InvokeMember("ResourceManager", BindingFlags.[Static] Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.GetProperty, Nothing, Nothing, New Object(-1) {}), ResourceManager)
                Dim resourceCulture As Globalization.CultureInfo = TryCast(_resourcesType.InvokeMember("Culture", BindingFlags.[Static] Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.GetProperty, Nothing, Nothing, New Object(-1) {}), Globalization.CultureInfo)
                ' The flag is set before the lookup, so if GetString throws, later reads return
                ' the raw key without retrying.
                _isLocalized = True

                If manager IsNot Nothing Then
                    DescriptionValue = manager.GetString(DescriptionValue, resourceCulture)
                End If

            End If

            Return DescriptionValue

        End Get
    End Property

End Class

Public Module ErrorManagement

    Private _windowsEventLogName As String = "Application"

    Public Property WindowsEventLogName() As String
        Get
            Return _windowsEventLogName
        End Get
        Set(ByVal value As String)
            _windowsEventLogName = value
        End Set
    End Property

    Public Sub LogError(ByVal errorMessage As String)
        Dim log As New EventLog()

        Try
            ' A log name missing on the local machine is reset to Application, and that reset
            ' persists for all later calls.
            If Not EventLog.Exists(WindowsEventLogName, ".") Then
                WindowsEventLogName = "Application"
            End If

            ' The log name also serves as the event source. Writing under an unregistered source
            ' needs rights to register it. Without them a SecurityException is swallowed and the
            ' message is dropped, while other exceptions reach the caller.
            log.Source = WindowsEventLogName
            log.WriteEntry(errorMessage, EventLogEntryType.Error)

        Catch ex As SecurityException
            ' Ignore
        Finally
            log.Dispose()
        End Try

    End Sub

    Public Sub LogException(ByVal message As String, ByVal ex As Exception)

        ' The format joins message, exception text and stack trace with newlines. A Nothing
        ' exception throws here, before anything is logged.
        LogError(String.Format("{0}{1}{2}{1}{3}", message, Environment.NewLine, ex.ToString(), ex.StackTrace))

    End Sub

    Public Sub LogWarning(ByVal errorMessage As String)
        Dim log As New EventLog()

        Try
            ' This follows the same fallback and source rules as LogError, but writes a Warning
            ' entry.
            If Not EventLog.Exists(WindowsEventLogName, ".") Then
                WindowsEventLogName = "Application"
            End If

            log.Source = WindowsEventLogName
            log.WriteEntry(errorMessage, EventLogEntryType.Warning)
        Catch ex As SecurityException
            ' Ignore
        Finally
            log.Dispose()
        End Try
    End Sub

    Public Sub LogInfo(ByVal infoMessage As String)
        Dim log As New EventLog()

        Try
            ' This follows the same fallback and source rules as LogError, but writes an
            ' Information entry.
            If Not EventLog.Exists(WindowsEventLogName, ".") Then
                WindowsEventLogName = "Application"
            End If

            log.Source = WindowsEventLogName
            log.WriteEntry(infoMessage, EventLogEntryType.Information)
        Catch ex As SecurityException
            ' Ignore
        Finally
            log.Dispose()
        End Try
    End Sub

End Module

Public Class FileAttributes

    Private Shared _assemblyTitle As String
    Private Shared _assemblyVersion As String

    Public Shared ReadOnly Property AssemblyTitle As String
        Get
            If _assemblyTitle Is Nothing Then
                ' The attributes variable is typed Object, so Length and indexing are late-bound.
                Dim attributes As Object = Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyTitleAttribute), False)
                If attributes.Length > 0 Then
                    Dim titleAttribute As AssemblyTitleAttribute = DirectCast(attributes(0), AssemblyTitleAttribute)
                    ' An empty title is ignored. The name then comes from the last segment of the
                    ' assembly's CodeBase URI without its extension.
                    If titleAttribute.Title <> "" Then
                        _assemblyTitle = titleAttribute.Title
                    End If
                End If
                If _assemblyTitle Is Nothing Then
                    _assemblyTitle = GetFileNameWithoutExtension(Assembly.GetExecutingAssembly().CodeBase)
                End If
            End If
            Return _assemblyTitle
        End Get
    End Property

    Public Shared ReadOnly Property AssemblyVersion As String
        Get
            If _assemblyVersion Is Nothing Then
                ' The version is read once and cached, as four dot-separated numbers such as
                ' 1.2.0.0.
                _assemblyVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString()
                'This returns a four-segment version number
            End If
            Return _assemblyVersion
        End Get
    End Property

End Class
