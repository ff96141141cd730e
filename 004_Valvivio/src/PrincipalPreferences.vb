Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' A user's preferences: his preferred working sites, language and defaults, the optional fields
''' shown in previews and the layout of the status windows. They are stored per user in
''' ValvivioPrincipalPreferences, the preferences as serialized XML (PreferencesXML) and the
''' layout as it is given (StatusLayoutXML).
''' </summary>
Public Class PrincipalPreferences

#Region "Fields"
    Private _principal As ValvivioPrincipal
    Private _row As DataRow
    Private _stored As SerializerClasses.SerializedValvivioPrincipalPreferences
    Private _previewOptionalFields As ObservableCollection(Of PreviewOptionalField)
    Private _serializedStatusLayout As Byte()
#End Region

#Region "Constructors"
    Protected Friend Sub New(ByVal principal As ValvivioPrincipal, ByVal row As DataRow)
        _principal = principal
        _row = row
        Load()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The enrolled sites the user works with when a session starts; set by the preferences page.
    ''' </summary>
    Public Property PreferredSites As List(Of Site)
        Get
            Return (From site As Site In _principal.EnrolledSites Where _stored.PreferredSites.Contains(site.ID)).ToList
        End Get
        Set(ByVal value As List(Of Site))
            _stored.PreferredSites = value.Select(Function(site) site.ID).ToList
        End Set
    End Property

    ''' <summary>
    ''' The language the user works in; the current one until he picks another.
    ''' </summary>
    Public Property PreferredCulture As CultureInfo
        Get
            If String.IsNullOrEmpty(_stored.PreferredCulture) Then Return CultureInfo.CurrentUICulture
            Return CultureInfo.GetCultureInfo(_stored.PreferredCulture)
        End Get
        Set(ByVal value As CultureInfo)
            _stored.PreferredCulture = If(value Is Nothing, Nothing, value.Name)
        End Set
    End Property

    Public Property NewPersonAddedToAllSites As Boolean
        Get
            Return _stored.NewPersonAddedToAllSites
        End Get
        Set(ByVal value As Boolean)
            _stored.NewPersonAddedToAllSites = value
        End Set
    End Property

    Public Property AutoEnrollCredToAllPersonsSites As Boolean
        Get
            Return _stored.AutoEnrollCredToAllPersonsSites
        End Get
        Set(ByVal value As Boolean)
            _stored.AutoEnrollCredToAllPersonsSites = value
        End Set
    End Property

    Public Property UseAdvancedSearch As Boolean
        Get
            Return _stored.UseAdvancedSearch
        End Get
        Set(ByVal value As Boolean)
            _stored.UseAdvancedSearch = value
        End Set
    End Property

    Public Property HealthProblemsMuteAlarmSound As Boolean
        Get
            Return _stored.HealthProblemsMuteAlarmSound
        End Get
        Set(ByVal value As Boolean)
            _stored.HealthProblemsMuteAlarmSound = value
        End Set
    End Property

    ''' <summary>
    ''' Which users a site the user creates is given to at first.
    ''' </summary>
    Public Property DefaultUsersSelectedOnCreateSite As Enums.CreateSiteDefaultSelectedUsers
        Get
            Return _stored.DefaultUsersSelectedOnCreateSite
        End Get
        Set(ByVal value As Enums.CreateSiteDefaultSelectedUsers)
            _stored.DefaultUsersSelectedOnCreateSite = value
        End Set
    End Property

    ''' <summary>
    ''' The optional fields shown in the preview of a person, in order.
    ''' </summary>
    Public ReadOnly Property PreviewOptionalFields As ObservableCollection(Of PreviewOptionalField)
        Get
            Return _previewOptionalFields
        End Get
    End Property

    ''' <summary>
    ''' The saved layout of the status windows, as the windows wrote it; Nothing for the default
    ''' layout. Written by SaveStatusLayout.
    ''' </summary>
    Public Property SerializedStatusLayout As Byte()
        Get
            Return _serializedStatusLayout
        End Get
        Set(ByVal value As Byte())
            _serializedStatusLayout = value
        End Set
    End Property
#End Region

#Region "Loading"
    ''' <summary>
    ''' Reads the preferences from the row; a row without them gives the defaults.
    ''' </summary>
    Private Sub Load()
        _stored = Nothing
        If Not IsDBNull(_row("PreferencesXML")) Then
            Using stream As New MemoryStream(DirectCast(_row("PreferencesXML"), Byte()))
                _stored = TryCast(New XmlSerializer(GetType(SerializerClasses.SerializedValvivioPrincipalPreferences)).Deserialize(stream), SerializerClasses.SerializedValvivioPrincipalPreferences)
            End Using
        End If
        If _stored Is Nothing Then _stored = New SerializerClasses.SerializedValvivioPrincipalPreferences

        _previewOptionalFields = New ObservableCollection(Of PreviewOptionalField)
        For Each field As SerializerClasses.SerializedPreviewOptionalField In _stored.PreviewOptionalFields
            Dim preview As PreviewOptionalField = FindPreviewOptionalField(field)
            If preview IsNot Nothing Then _previewOptionalFields.Add(preview)
        Next

        _serializedStatusLayout = If(IsDBNull(_row("StatusLayoutXML")), Nothing, DirectCast(_row("StatusLayoutXML"), Byte()))
    End Sub

    ''' <summary>
    ''' The preview field of the stored IDs: a common optional field, or an optional field of its
    ''' site, which must be one of the user's enrolled sites. Nothing when the field or the site is
    ''' gone.
    ''' </summary>
    Private Function FindPreviewOptionalField(ByVal field As SerializerClasses.SerializedPreviewOptionalField) As PreviewOptionalField
        If field.SiteID = Guid.Empty Then
            Dim common As OptionalField = ApplicationSettings.CommonOptionalFields.FirstOrDefault(Function(f) f.ID = field.OptionalFieldID)
            Return If(common Is Nothing, Nothing, New PreviewOptionalField(common))
        End If
        Dim site As Site = _principal.EnrolledSites.FirstOrDefault(Function(s) s.ID = field.SiteID)
        Dim siteField As OptionalField = ApplicationSettings.SiteOptionalFields.FirstOrDefault(Function(f) f.ID = field.OptionalFieldID)
        Return If(site Is Nothing OrElse siteField Is Nothing, Nothing, New PreviewOptionalField(siteField, site))
    End Function

    ''' <summary>
    ''' Reads the stored preferences again, dropping unsaved changes.
    ''' </summary>
    Public Sub Refresh()
        Dim row As DataRow = DAL.ValvivioPrincipalPreferences.GetPreferences(_principal.ID)
        If row IsNot Nothing Then _row = row
        Load()
    End Sub

    ''' <summary>
    ''' Drops the unsaved changes, going back to the preferences as last read.
    ''' </summary>
    Public Sub RejectChanges()
        Load()
    End Sub
#End Region

#Region "Saving"
    ''' <summary>
    ''' Writes the preferences (not the status layout).
    ''' </summary>
    Public Sub SavePreferences()
        _stored.PreviewOptionalFields = (From field As PreviewOptionalField In _previewOptionalFields
                                         Select New SerializerClasses.SerializedPreviewOptionalField With {
                                             .OptionalFieldID = field.OptionalField.ID,
                                             .SiteID = If(field.Site Is Nothing, Guid.Empty, field.Site.ID)}).ToList
        Dim preferences As Byte()
        Using stream As New MemoryStream
            Dim serializer As New XmlSerializer(GetType(SerializerClasses.SerializedValvivioPrincipalPreferences))
            serializer.Serialize(stream, _stored)
            preferences = stream.ToArray
        End Using
        Write(Sub(transaction) DAL.ValvivioPrincipalPreferences.SavePreferences(_row, preferences, transaction))
    End Sub

    ''' <summary>
    ''' Writes SerializedStatusLayout alone.
    ''' </summary>
    Public Sub SaveStatusLayout()
        Write(Sub(transaction) DAL.ValvivioPrincipalPreferences.SaveStatusLayout(_row, _serializedStatusLayout, transaction))
    End Sub

    Private Sub Write(ByVal save As Action(Of System.Data.Common.DbTransaction))
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Exit Sub
        Using connection As System.Data.Common.DbConnection = DAL.Common.GetNewConnection
            connection.Open()
            Using transaction As System.Data.Common.DbTransaction = connection.BeginTransaction
                Try
                    save(transaction)
                    transaction.Commit()
                Catch ex As Exception
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub
#End Region

End Class

''' <summary>
''' An optional field shown in the preview of a person: a common field, or a field of one site.
''' </summary>
Public Class PreviewOptionalField

    Private ReadOnly _optionalField As OptionalField
    Private ReadOnly _site As Site

    Public Sub New(ByVal optionalField As OptionalField, Optional ByVal site As Site = Nothing)
        _optionalField = optionalField
        _site = site
    End Sub

    Public ReadOnly Property OptionalField As OptionalField
        Get
            Return _optionalField
        End Get
    End Property

    ''' <summary>
    ''' The site of a site field; Nothing for a common field.
    ''' </summary>
    Public ReadOnly Property Site As Site
        Get
            Return _site
        End Get
    End Property

End Class

Namespace SerializerClasses

    ''' <summary>
    ''' The stored form of a user's preferences (PreferencesXML). Sites and fields are kept by ID.
    ''' </summary>
    <Serializable()>
    Public Class SerializedValvivioPrincipalPreferences
        Public PreferredSites As New List(Of Guid)
        Public PreferredCulture As String
        Public NewPersonAddedToAllSites As Boolean
        Public AutoEnrollCredToAllPersonsSites As Boolean
        Public UseAdvancedSearch As Boolean
        Public HealthProblemsMuteAlarmSound As Boolean
        Public DefaultUsersSelectedOnCreateSite As Enums.CreateSiteDefaultSelectedUsers
        Public PreviewOptionalFields As New List(Of SerializedPreviewOptionalField)
    End Class

    ''' <summary>
    ''' A preview optional field by ID; SiteID is Guid.Empty for a common field.
    ''' </summary>
    <Serializable()>
    Public Class SerializedPreviewOptionalField
        Public OptionalFieldID As Guid
        Public SiteID As Guid
    End Class

End Namespace
