Imports System.Configuration
Imports System.Reflection

''' <summary>
''' Installation-wide settings and the lists every part of the program shares. The database
''' settings (the ApplicationSettings table) are read on first use of AppSettings; the connection to
''' that database is itself a setting of the application's configuration file.
''' </summary>
Partial Public Class ApplicationSettings

#Region "Fields"
    Private Shared _instance As New ApplicationSettings
    Private Shared _appSettings As DatabaseSettings
    Private Shared _connectionString As String
    Private Shared ReadOnly _settingsLock As New Object
#End Region

#Region "Constructors"
    Private Sub New()
    End Sub
#End Region

#Region "Application"
    ''' <summary>
    ''' The one instance, for bindings that need an object to start from.
    ''' </summary>
    Public Shared ReadOnly Property Instance As ApplicationSettings
        Get
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' The connection string of the Valvivio database: the connectionStrings entry named
    ''' "Valvivio" in the application's configuration file, unless set here first. Setting it
    ''' points every later connection at another server or database.
    ''' </summary>
    Public Shared Property ConnectionString As String
        Get
            If _connectionString Is Nothing Then
                Dim entry As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("Valvivio")
                If entry IsNot Nothing Then _connectionString = entry.ConnectionString
            End If
            Return _connectionString
        End Get
        Set(ByVal value As String)
            _connectionString = value
        End Set
    End Property

    ''' <summary>
    ''' The running program's name, under which it registers its connection and claims licences.
    ''' </summary>
    Public Shared ReadOnly Property ApplicationName As String
        Get
            Return ApplicationAssembly.GetName.Name
        End Get
    End Property

    Public Shared ReadOnly Property ApplicationVersion As String
        Get
            Return ApplicationAssembly.GetName.Version.ToString
        End Get
    End Property

    ''' <summary>
    ''' The program's own assembly, or this library's when it runs inside a host without one.
    ''' </summary>
    Private Shared ReadOnly Property ApplicationAssembly As Assembly
        Get
            Return If(Assembly.GetEntryAssembly, Assembly.GetExecutingAssembly)
        End Get
    End Property

    ''' <summary>
    ''' The interval, in milliseconds, at which shared lists reload from the database: the
    ''' appSettings entry "RefreshTime" of the configuration file, one minute without it.
    ''' </summary>
    Public Shared ReadOnly Property RefreshTime As Double
        Get
            Dim value As Double
            If Double.TryParse(ConfigurationManager.AppSettings("RefreshTime"), value) AndAlso value > 0 Then Return value
            Return 60000
        End Get
    End Property

    ''' <summary>
    ''' Set from the command line: search pages keep their criteria between searches.
    ''' </summary>
    Public Shared Property SaveSearchCriteria As Boolean

    ''' <summary>
    ''' Cleared by a client that must not reuse the logins of an earlier run.
    ''' </summary>
    Public Shared Property RecycleLogins As Boolean = True
#End Region

#Region "Database settings"
    ''' <summary>
    ''' The settings stored in the database, read on first use. Nothing while the database cannot
    ''' be reached or holds no settings; the next read tries again.
    ''' </summary>
    Public Shared ReadOnly Property AppSettings As DatabaseSettings
        Get
            If _appSettings Is Nothing Then
                SyncLock _settingsLock
                    If _appSettings Is Nothing Then
                        Dim row As DataRow = DAL.Settings.GetSettings
                        If row IsNot Nothing Then _appSettings = New DatabaseSettings(row)
                    End If
                End SyncLock
            End If
            Return _appSettings
        End Get
    End Property

    ''' <summary>
    ''' How much detail the system log records; Basic until the settings are read.
    ''' </summary>
    Public Shared ReadOnly Property LoggingLevel As Enums.LoggingLevel
        Get
            Dim settings As DatabaseSettings = AppSettings
            Return If(settings Is Nothing, Enums.LoggingLevel.Basic, settings.LoggingLevel)
        End Get
    End Property

    ''' <summary>
    ''' Drops the settings read so far, so the next read of AppSettings loads them again.
    ''' </summary>
    Public Shared Sub Refresh()
        SyncLock _settingsLock
            _appSettings = Nothing
        End SyncLock
    End Sub
#End Region

End Class

''' <summary>
''' The settings row of the ApplicationSettings table, as ApplicationSettings.AppSettings gives
''' it. The options of the Application Utilities page are edited here and written by Save. (Named
''' apart from the AppSettings property, so files that import ApplicationSettings reach the
''' property by that name.)
''' </summary>
Public Class DatabaseSettings
    Inherits UniqueBase

    Private _customSiteIdentifier As CustomUniqueIdentifier
    Private _customPersonIdentifier As CustomUniqueIdentifier
    Private _ePlexVisible As Boolean
    Private _koneVisible As Boolean

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        _customSiteIdentifier = New CustomUniqueIdentifier(row, "CustomSiteIdentifier")
        _customPersonIdentifier = New CustomUniqueIdentifier(row, "CustomPersonIdentifier")
        CheckEplexVisibility()
        CheckKONEVisibility()
    End Sub

    Private Function Flag(ByVal column As String) As Boolean
        Return Not IsDBNull(_row(column)) AndAlso CBool(_row(column))
    End Function

    Private Function Number(ByVal column As String) As Integer
        Return If(IsDBNull(_row(column)), 0, CInt(_row(column)))
    End Function

    Private Function Text(ByVal column As String) As String
        Return If(IsDBNull(_row(column)), String.Empty, CStr(_row(column)))
    End Function

    ''' <summary>
    ''' Records the change for the system log, sets the column and announces the property of the
    ''' same name.
    ''' </summary>
    Private Sub SetValue(ByVal column As String, ByVal value As Object)
        _propertyHistory.Add(column, _row(column), Me, False, "", True, Nothing)
        _row(column) = value
        OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(column))
    End Sub

#Region "Features"
    Public ReadOnly Property CMACFeaturesEnabled As Boolean
        Get
            Return Flag("CMACFeaturesEnabled")
        End Get
    End Property

    Public ReadOnly Property MIVORAFeaturesEnabled As Boolean
        Get
            Return Flag("MIVORAFeaturesEnabled")
        End Get
    End Property

    Public ReadOnly Property SymelorIntegratedMode As Boolean
        Get
            Return Flag("SymelorIntegratedMode")
        End Get
    End Property

    Public ReadOnly Property KabaIntegratedMode As Boolean
        Get
            Return Flag("KabaIntegratedMode")
        End Get
    End Property

    Public Property ForcedWorkingSites As Boolean
        Get
            Return Flag("ForcedWorkingSites")
        End Get
        Set(ByVal value As Boolean)
            SetValue("ForcedWorkingSites", value)
        End Set
    End Property

    Public Property SiteNotesEnabled As Boolean
        Get
            Return Flag("SiteNotesEnabled")
        End Get
        Set(ByVal value As Boolean)
            SetValue("SiteNotesEnabled", value)
        End Set
    End Property

    Public Property MiddleNameEnabled As Boolean
        Get
            Return Flag("MiddleNameEnabled")
        End Get
        Set(ByVal value As Boolean)
            SetValue("MiddleNameEnabled", value)
        End Set
    End Property

    Public Property EnforcePeopleSiteEnrollment As Boolean
        Get
            Return Flag("EnforcePeopleSiteEnrollment")
        End Get
        Set(ByVal value As Boolean)
            SetValue("EnforcePeopleSiteEnrollment", value)
        End Set
    End Property

    Public ReadOnly Property LoggingLevel As Enums.LoggingLevel
        Get
            Return CType(Number("LoggingLevel"), Enums.LoggingLevel)
        End Get
    End Property
#End Region

#Region "Credentials"
    Public Property DuplicatePINSEnabled As Boolean
        Get
            Return Flag("DuplicatePINSEnabled")
        End Get
        Set(ByVal value As Boolean)
            SetValue("DuplicatePINSEnabled", value)
        End Set
    End Property

    Public Property AutoGeneratePIN As Boolean
        Get
            Return Flag("AutoGeneratePIN")
        End Get
        Set(ByVal value As Boolean)
            SetValue("AutoGeneratePIN", value)
        End Set
    End Property

    Public ReadOnly Property LargeCardMode As Boolean
        Get
            Return Flag("LargeCardMode")
        End Get
    End Property

    ''' <summary>
    ''' The facility code of corporate card formats, as hexadecimal text; empty when not set.
    ''' </summary>
    Public ReadOnly Property CorporateID As String
        Get
            Return Text("CorporateID")
        End Get
    End Property

    Public ReadOnly Property AutoDeleteOnExpiry As Enums.AutoDeleteOnExpiryType
        Get
            Return CType(Number("AutoDeleteOnExpiry"), Enums.AutoDeleteOnExpiryType)
        End Get
    End Property

    ''' <summary>
    ''' Mobile credentials need the installation's RSA key, which is stored with the settings.
    ''' </summary>
    Public Function RSAKeyExists() As Boolean
        Return Not String.IsNullOrEmpty(Text("RSAKey"))
    End Function

    ''' <summary>
    ''' The installation's RSA key, in the XML form an RSA provider reads, that opens mobile
    ''' credential files; empty while none is stored.
    ''' </summary>
    Public ReadOnly Property RSAKey As String
        Get
            Return Text("RSAKey")
        End Get
    End Property
#End Region

#Region "Logins"
    ''' <summary>
    ''' Days a password stays valid; 0 or less never expires.
    ''' </summary>
    Public Property PasswordExpiration As Integer
        Get
            Return Number("PasswordExpiration")
        End Get
        Set(ByVal value As Integer)
            SetValue("PasswordExpiration", value)
        End Set
    End Property

    ''' <summary>
    ''' Failed logins after which a user is locked out.
    ''' </summary>
    Public Property AllowedLoginAttempts As Integer
        Get
            Return Number("AllowedLoginAttempts")
        End Get
        Set(ByVal value As Integer)
            SetValue("AllowedLoginAttempts", value)
        End Set
    End Property
#End Region

#Region "Photos"
    ''' <summary>
    ''' Photos over this size, in units of 256 KB, are reduced.
    ''' </summary>
    Public Property ReducePhotosOverSize As Integer
        Get
            Return Number("ReducePhotosOverSize")
        End Get
        Set(ByVal value As Integer)
            SetValue("ReducePhotosOverSize", value)
        End Set
    End Property

    ''' <summary>
    ''' The size, in units of 256 KB, that large photos are reduced to.
    ''' </summary>
    Public Property ReducePhotosToSize As Integer
        Get
            Return Number("ReducePhotosToSize")
        End Get
        Set(ByVal value As Integer)
            SetValue("ReducePhotosToSize", value)
        End Set
    End Property
#End Region

#Region "Custom identifiers"
    Public ReadOnly Property CustomSiteIdentifier As CustomUniqueIdentifier
        Get
            Return _customSiteIdentifier
        End Get
    End Property

    Public ReadOnly Property CustomPersonIdentifier As CustomUniqueIdentifier
        Get
            Return _customPersonIdentifier
        End Get
    End Property
#End Region

#Region "Visibility"
    ''' <summary>
    ''' Whether E-Plex features show, as found by the last CheckEplexVisibility.
    ''' </summary>
    Public ReadOnly Property EPlexVisible As Boolean
        Get
            Return _ePlexVisible
        End Get
    End Property

    ''' <summary>
    ''' Whether KONE features show, as found by the last CheckKONEVisibility.
    ''' </summary>
    Public ReadOnly Property KONEVisible As Boolean
        Get
            Return _koneVisible
        End Get
    End Property

    ''' <summary>
    ''' Looks again whether E-Plex door groups exist, after door groups were added or deleted.
    ''' </summary>
    Public Sub CheckEplexVisibility()
        _ePlexVisible = DAL.Settings.EPlexDoorGroupsExist
    End Sub

    ''' <summary>
    ''' Looks again whether KONE controllers exist, after such controllers were added or deleted.
    ''' </summary>
    Public Sub CheckKONEVisibility()
        _koneVisible = DAL.Settings.KONEControllersExist
    End Sub
#End Region

#Region "Saving"
    ''' <summary>
    ''' Writes the edited settings. A row changed by another client since it was read raises
    ''' ValvivioConcurrencyException.
    ''' </summary>
    Public Sub Save()
        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return

        PreSave()
        Using connection As Common.DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Return
            Using transaction As Common.DbTransaction = connection.BeginTransaction()
                Try
                    DAL.Settings.Save(_row, transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException()
                End Try
            End Using
        End Using

        AcceptChanges()
    End Sub
#End Region

End Class

''' <summary>
''' An installation-defined identifier for sites or people (for example an employee number):
''' whether it is used, its caption, whether it is required and shown in object names, and the
''' input mask for its values. Read from the settings columns that start with the given prefix.
''' </summary>
Public Class CustomUniqueIdentifier

    Private ReadOnly _isEnabled As Boolean
    Private ReadOnly _isRequired As Boolean
    Private ReadOnly _displayInObjectName As Boolean
    Private ReadOnly _name As String
    Private ReadOnly _inputMask As String

    Protected Friend Sub New(ByVal row As DataRow, ByVal prefix As String)
        _isEnabled = ColumnFlag(row, prefix & "Enabled")
        _isRequired = ColumnFlag(row, prefix & "Required")
        _displayInObjectName = ColumnFlag(row, prefix & "DisplayInObjectName")
        _name = ColumnText(row, prefix & "Name")
        _inputMask = ColumnText(row, prefix & "InputMask")
    End Sub

    Private Shared Function ColumnFlag(ByVal row As DataRow, ByVal column As String) As Boolean
        Return Not IsDBNull(row(column)) AndAlso CBool(row(column))
    End Function

    Private Shared Function ColumnText(ByVal row As DataRow, ByVal column As String) As String
        Return If(IsDBNull(row(column)), String.Empty, CStr(row(column)))
    End Function

    Public ReadOnly Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
    End Property

    Public ReadOnly Property IsRequired As Boolean
        Get
            Return _isRequired
        End Get
    End Property

    Public ReadOnly Property DisplayInObjectName As Boolean
        Get
            Return _displayInObjectName
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property InputMask As String
        Get
            Return _inputMask
        End Get
    End Property

End Class
