' Plain data containers describe a bulk edit as a list of target IDs plus a list of
' property-name/value settings, for credentials, persons and person optional fields. Each setting
' carries only the name of the property to change, with the new value added by derived types. The
' groups setting keeps its add flag inside the inherited untyped Value as a Boolean. A shared
' helper hands the groups case to the data layer.
Imports System.Collections.Generic

''' <summary>
''' Abstract root for single-property changes; it holds only the target property name.
''' </summary>
Public MustInherit Class BulkUpdateSetting
    Public Property PropertyToUpdate As String

    Public Sub New(ByVal propertyName As String)
        PropertyToUpdate = propertyName
    End Sub
End Class
#Region "Credential Bulk Update Settings"
''' <summary>
''' The parameterless constructor leaves FullUpload False and both lists empty but non-null.
''' </summary>
Public Class CredentialBulkUpdateSettings
    Public Property CredentialIDs As List(Of Guid)
    Public Property UpdateSettings As List(Of CredentialUpdateSetting)
    Public Property FullUpload As Boolean

    Public Sub New()
        CredentialIDs = New List(Of Guid)
        UpdateSettings = New List(Of CredentialUpdateSetting)
    End Sub

    Public Sub New(ByVal credentialIDs As List(Of Guid), ByVal FullUpload As Boolean)
        ' Keeps the caller's list reference rather than a copy, so later edits to that list show
        ' up here; UpdateSettings always starts empty.
        Me.CredentialIDs = credentialIDs
        UpdateSettings = New List(Of CredentialUpdateSetting)
        Me.FullUpload = FullUpload
    End Sub
End Class

Public Class CredentialUpdateSetting
    Inherits BulkUpdateSetting

    Public Property Value As Object

    Public Sub New(ByVal propertyName As String, ByVal newValue As Object)
        MyBase.New(propertyName)
        Me.Value = newValue
    End Sub
End Class

Public Class CredentialGroupsUpdateSetting
    Inherits CredentialUpdateSetting

    Public Sub New(ByVal s As Site)
        ' Every constructor fixes the property name to "Groups" and seeds Value with False, so
        ' AddGroup reads False unless the third constructor or the setter changes it.
        MyBase.New("Groups", False)
        _site = s
        _groupIDs = New List(Of Guid)
    End Sub

    Public Sub New(ByVal s As Site, ByVal gIDs As List(Of Guid))
        MyBase.New("Groups", False)
        _site = s
        ' A Nothing gIDs is stored as is, so GroupIDs can return Nothing.
        _groupIDs = gIDs
    End Sub

    Public Sub New(ByVal s As Site, ByVal gIDs As List(Of Guid), ByVal addGroup As Boolean)
        MyBase.New("Groups", False)
        _site = s
        _groupIDs = gIDs
        Value = addGroup
    End Sub
    
    Private _site As Site

    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(ByVal value As Site)
            _site = value
        End Set
    End Property

    Private _groupIDs As List(Of Guid)

    Public ReadOnly Property GroupIDs As List(Of Guid)
        Get
            Return _groupIDs
        End Get
    End Property

    ''' <summary>
    ''' Read through DirectCast, so if Value was replaced via the base class with a non-Boolean such
    ''' as a string, this getter throws InvalidCastException.
    ''' </summary>
    Public Property AddGroup As Boolean
        Get
            Return DirectCast(Value, Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.Value = value
        End Set
    End Property

#Region "Shared Methods"
    ''' <summary>
    ''' Passes the site, group and credential IDs unchanged to the data layer and returns its
    ''' result.
    ''' </summary>
    Public Shared Function CheckIfLocksWillGoOver(ByVal Site_ID As Guid, ByVal Group_IDs As List(Of Guid), ByVal Credential_IDs As List(Of Guid))
        Return Valvivio.DAL.EPlexDoor.BulkUpdateOverLocks(Site_ID, Group_IDs, Credential_IDs)
    End Function
#End Region

End Class
#End Region

#Region "PersonBulkUpdate"
Public Class PersonBulkUpdateSettings

    Public Property PersonIDs As List(Of Guid)

    Public Property UpdateSettings As List(Of PersonUpdateSetting)

    Public Property FullUpload As Boolean


    Public Sub New()
        PersonIDs = New List(Of Guid)
        UpdateSettings = New List(Of PersonUpdateSetting)
    End Sub

    ''' <summary>
    ''' Same pattern as the credential container: caller's list kept by reference, settings list
    ''' started empty.
    ''' </summary>
    Public Sub New(ByVal IDs As List(Of Guid), ByVal FullUpload As Boolean)
        PersonIDs = IDs
        UpdateSettings = New List(Of PersonUpdateSetting)
        Me.FullUpload = FullUpload
    End Sub


End Class

Public Class PersonUpdateSetting
    Inherits BulkUpdateSetting

    Public Property Value As Object

    Public Sub New(ByVal propertyName As String, ByVal newValue As Object)
        MyBase.New(propertyName)
        Me.Value = newValue
    End Sub
End Class
#End Region

#Region "PersonOptionalFieldsBulkUpdate"
Public Class OptionalFieldsBulkUpdateSettings

    Public Property PersonIDs As List(Of Guid)


    Public Property CommonOptionalFieldsUpdateSettings As List(Of OptionalFieldsUpdateSettings)
    Public Property SiteOptionalFieldsUpdateSettings As List(Of OptionalFieldsUpdateSettings)

    ''' <summary>
    ''' No parameterless constructor; all three lists are stored exactly as passed, Nothing
    ''' included.
    ''' </summary>
    Public Sub New(ByVal IDs As List(Of Guid), ByVal CommonOptFields As List(Of OptionalFieldsUpdateSettings), ByVal SiteOptFields As List(Of OptionalFieldsUpdateSettings))
        PersonIDs = IDs
        CommonOptionalFieldsUpdateSettings = CommonOptFields
        SiteOptionalFieldsUpdateSettings = SiteOptFields
    End Sub
End Class
#End Region
