''' <summary>
''' Data holders that an import builds before saving. An ImportPerson owns its ImportCredential and
''' ImportOptionalField objects, each of which points back to it through Parent. Each credential
''' holds ImportCredentialSiteGroups entries that pair a Site with the groups assigned there.
''' ImportPeople.Save walks people, then credentials, then site groups, and collects the IDs of
''' ePlex groups for each site to mark doors dirty. ImportEPlexDoor records a door's site,
''' credential count and access group IDs.
''' </summary>
Public Class ImportPerson

    Public Property ID As Guid
    Public Property GivenName As String
    Public Property Surname As String
    Public Property MiddleName As String
    Public Property PersonType As PersonType
    Public Property FullName As String
    Public Property IsActive As Boolean
    Public Property ExtendedEntry As Boolean
    Public Property Email As String
    Public Property PhotoPath As String
    Public Property PhotoName As String
    Public Property PhotoExtension As Enums.ImageExtension
    Public Property Photo As Byte()
    Public Property Comment As String

    Public Property Sites As List(Of Site)
    Public Property Credentials As List(Of ImportCredential)
    Public Property OptionalFields As List(Of ImportOptionalField)

    Public Sub New(ByVal importGivenName As String, ByVal importSurname As String, ByVal importAccessibility As Boolean, ByVal importPersonType As PersonType, ByVal importSites As List(Of Site),
                   Optional ByVal importIsActive As Boolean = True, Optional importMiddleName As String = Nothing, Optional ByVal importEmail As String = Nothing, Optional ByVal importPhoto As Byte() = Nothing,
                   Optional ByVal importPhotoExtension As Enums.ImageExtension = Enums.ImageExtension.jpg, Optional ByVal importComment As String = Nothing)

        ' A fresh Guid is made on every construction, so building the same person twice yields two
        ' different IDs.
        Me.ID = Guid.NewGuid
        Me.GivenName = importGivenName
        Me.Surname = importSurname
        Me.MiddleName = importMiddleName
        Me.PersonType = importPersonType


        ' The middle name is used only when the setting is on and the value is not blank. For
        ' "Ann", "B", "Lee" this gives "Ann B Lee" with the setting on and "Ann Lee" with it off.
        If ApplicationSettings.AppSettings.MiddleNameEnabled = False OrElse String.IsNullOrWhiteSpace(Me.MiddleName) Then
            ' Single quotes are doubled in FullName only, so "O'Neil" and "Ray" become "O''Neil
            ' Ray". GivenName and Surname keep their raw values.
            Me.FullName = $"{Replace(Me.GivenName, "'", "''")} {Replace(Me.Surname, "'", "''")}"
        Else
            Me.FullName = $"{Replace(Me.GivenName, "'", "''")} {Replace(Me.MiddleName, "'", "''")} {Replace(Me.Surname, "'", "''")}"
        End If


        Me.IsActive = importIsActive
        ' ExtendedEntry is taken from the importAccessibility argument.
        Me.ExtendedEntry = importAccessibility
        Me.Email = importEmail
        Me.Photo = importPhoto
        Me.PhotoExtension = importPhotoExtension
        Me.Comment = importComment

        Me.Sites = importSites
        ' Both lists start empty rather than Nothing, because Save reads Credentials through
        ' SelectMany without a null check.
        Me.Credentials = New List(Of ImportCredential)
        Me.OptionalFields = New List(Of ImportOptionalField)
    End Sub

End Class

Public Class ImportCredential

    Public Property Parent As ImportPerson
    Public Property ID As Guid
    Public Property Type As Valvivio.Enums.CredentialType
    Public Property Number As String
    Public Property PIN As Integer
    Public Property Name As String
    Public Property FullName As String
    Public Property IsActive As Boolean
    Public Property HexNumber As String
    Public Property IsTemporary As Boolean
    Public Property LimitedUses As Integer?
    Public Property OriginalLimitedUses As Integer?
    Public Property ValidFrom As Date?
    Public Property ValidTo As Date?

    Public Property Sites As List(Of Site)
    Public Property CredentialSiteGroups As List(Of ImportCredentialSiteGroups)

    Public Sub New(ByVal importParent As ImportPerson, ByVal importCredentialType As Enums.CredentialType, ByVal importNumber As String, ByVal importHexNumber As String, ByVal importPin As Integer, ByVal importCredentialName As String, ByVal importIsActive As Boolean, ByVal importSites As List(Of Site), ByVal importIsTemporary As Boolean,
                   Optional ByVal importLimitedUses As Integer? = Nothing, Optional ByVal importValidFrom As Date? = Nothing, Optional ByVal importValidTo As Date? = Nothing)

        ' A new Guid is made per credential, just as for people.
        Me.ID = Guid.NewGuid
        Me.Parent = importParent
        Me.Type = importCredentialType
        Me.Number = importNumber
        Me.PIN = importPin
        Me.Name = importCredentialName
        Me.IsActive = importIsActive
        Me.HexNumber = importHexNumber
        Me.Sites = importSites
        Me.IsTemporary = importIsTemporary

        ' Each of these stays Nothing unless a value is passed. OriginalLimitedUses is never set
        ' here.
        If importLimitedUses IsNot Nothing AndAlso importLimitedUses.HasValue Then Me.LimitedUses = importLimitedUses
        If importValidFrom IsNot Nothing AndAlso importValidFrom.HasValue Then Me.ValidFrom = importValidFrom
        If importValidTo IsNot Nothing AndAlso importValidTo.HasValue Then Me.ValidTo = importValidTo


        ' A blank or whitespace Name leaves FullName equal to Number. Otherwise it becomes "Number
        ' - Name", for example "1234 - Main card".
        If String.IsNullOrWhiteSpace(Me.Name) Then
            Me.FullName = Me.Number
        Else
            Me.FullName = $"{Me.Number} - {Me.Name}"
            Replace(Me.FullName, "'", "''")
        End If
        ' This starts empty. Site-group pairs are added after construction, and Save reads them
        ' per site.
        Me.CredentialSiteGroups = New List(Of ImportCredentialSiteGroups)

    End Sub
    ''' <summary>
    ''' Returns Nothing if not all access groups can be found on ePlex doors on the site.
    ''' Returns List(Of String) of devices that would go over their lock count if NumberOfCredentials put on them
    ''' </summary>
    ''' <param name="site"></param>
    ''' <param name="grps"></param>
    ''' <param name="NumberOfCredentials"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckIfLocksWillGoOver(site As Site, grps As List(Of Group), NumberOfCredentials As Integer) As List(Of String)
        ' site must not be Nothing, since its ID is read before the call.
        Return DAL.EPlexDoor.BlockLoadOverLocks(site.ID, grps, NumberOfCredentials)
    End Function

End Class

Public Class ImportCredentialSiteGroups

    Public Property Parent As ImportCredential
    Public Property Site As Site
    ''' <summary>
    ''' Save keeps only the groups whose IsEPlex is true, and only for entries whose Site equals the
    ''' site being processed.
    ''' </summary>
    Public Property AssignedGroups As List(Of Group)

    ''' <summary>
    ''' Unlike the other constructors, the site comes first and the parent credential second.
    ''' </summary>
    Public Sub New(ByVal importSite As Site, ByVal importCredential As ImportCredential, ByVal importGroups As List(Of Group))
        Me.Site = importSite
        Me.Parent = importCredential
        Me.AssignedGroups = importGroups
    End Sub

End Class

Public Class ImportOptionalField

    Public Property Parent As ImportPerson
    Public Property ID As Guid
    Public Property Name As String
    Public Property Value As String

    ''' <summary>
    ''' Unlike people and credentials, the ID here is supplied by the caller rather than generated.
    ''' </summary>
    Public Sub New(ByVal importParent As ImportPerson, ByVal optionalFieldID As Guid, ByVal optionalFieldName As String, ByVal optionalFieldValue As String)
        Me.Parent = importParent
        Me.ID = optionalFieldID
        Me.Name = optionalFieldName
        Me.Value = optionalFieldValue
    End Sub

End Class

''' <summary>
''' Container for ePlex Door Information 
''' </summary>
''' <remarks>Assigned Access to on Import to These Doors then marks them as Dirty</remarks>
Public Class ImportEPlexDoor

    Public ReadOnly Property Site_ID As Guid
    Public ReadOnly Property ID As Guid
    Public ReadOnly Property Name As String
    Public Property TotalCredentialCount As Integer
    Public ReadOnly Property AccessGroups As New List(Of System.Guid)

    ''' <summary>
    ''' The read-only properties are set through their backing fields. TotalCredentialCount is the
    ''' only one that can change later.
    ''' </summary>
    Public Sub New(ByVal site_ID As Guid, ByVal EPD_ID As Guid, ByVal EPD_Name As String, ByVal CredCount As Integer)
        _site_ID = site_ID
        _id = EPD_ID
        _name = EPD_Name
        _totalCredentialCount = CredCount
    End Sub

    ''' <summary>
    ''' No duplicate check is made, so adding the same group twice stores it twice.
    ''' </summary>
    Public Sub AddAccessGroup(ByVal Group_ID As System.Guid)
        _accessGroups.Add(Group_ID)
    End Sub
End Class
