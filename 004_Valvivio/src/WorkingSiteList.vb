' Keeps a principal's working sites as an observable collection of Site objects, with a parallel
' list of site IDs that is written to the data layer whenever membership changes. The constructor
' passes the principal's preferred sites to the base collection, builds the ID list from those
' preferences (or from every enrolled site when there are none) and subscribes to data-layer
' events for sites added to or removed from a user. Add, Remove and Reset require the thread's
' current principal to be a ValvivioPrincipal, rebuild the ID list, store it through
' JoinValvivioPrincipalWorkingSites.SetWorkingSites, and refresh the principal's People when they
' are loaded. Dispose stores an empty list, cleans orphaned rows and unsubscribes the handlers.
Option Strict On
Option Explicit On

Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Security
Imports System.Threading

Imports Valvivio.Utils

Public Class WorkingSiteList
    Inherits HelperClasses.MTObservableCollection(Of Site)
    Implements IDisposable

#Region " Members "

    ''' <summary>
    ''' Owning principal; its ID and SessionID key every data-layer write made by this list. Set to
    ''' Nothing on dispose.
    ''' </summary>
    Private _parent As ValvivioPrincipal

    ''' <summary>
    ''' Each mutating method rebuilds this list from scratch (Clear, then fill), so it holds the
    ''' last set written to the data layer. WorkingSiteIDs returns this same instance, so callers'
    ''' changes affect it.
    ''' </summary>
    Private _workingSiteIDs As New List(Of Guid)

#End Region 'Members

#Region " Properties "

    ''' <summary>
    ''' Raised only at the end of Reset, after the data layer and People have been updated.
    ''' </summary>
    Public Event FilterReset()

    Public ReadOnly Property Parent() As ValvivioPrincipal
        Get
            Return _parent
        End Get
    End Property

    Public ReadOnly Property WorkingSiteIDs() As List(Of Guid)
        Get
            Return _workingSiteIDs
        End Get
    End Property

    ''' <summary>
    ''' Compares counts only, not identities: 3 working sites and 3 enrolled sites give True. Uses
    ''' the loaded EnrolledSites when available, otherwise asks the data layer for the count.
    ''' </summary>
    Public ReadOnly Property IsWorkingWithAllSites() As Boolean
        Get
            Dim loc_enrolledSiteCount As Integer = 0
            If (Parent.EnrolledSitesAreLoaded) Then
                loc_enrolledSiteCount = Parent.EnrolledSites.Count
            Else
                loc_enrolledSiteCount = Valvivio.DAL.JoinValvivioPrincipalWorkingSites.GetEnrolledSiteCount(Parent.ID)
            End If

            Return Me.Count = loc_enrolledSiteCount
        End Get
    End Property

    ''' <summary>
    ''' Depends only on how many sites are enrolled, not on how many are currently working sites.
    ''' </summary>
    Public ReadOnly Property CanWorkWithMultipleSites() As Boolean
        Get
            Dim loc_enrolledSiteCount As Integer = 0
            If (Parent.EnrolledSitesAreLoaded) Then
                loc_enrolledSiteCount = Parent.EnrolledSites.Count
            Else
                loc_enrolledSiteCount = Valvivio.DAL.JoinValvivioPrincipalWorkingSites.GetEnrolledSiteCount(Parent.ID)
            End If

            Return loc_enrolledSiteCount > 1
        End Get
    End Property

#End Region 'Properties

#Region " Constructors "

    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' _parent must be assigned before SetWorkingSites, which does nothing when _parent is Nothing.
    ''' The handlers are attached only after the initial IDs are stored.
    ''' </summary>
    Protected Friend Sub New(ByVal principal As ValvivioPrincipal)
        MyBase.New(principal.Preferences.PreferredSites)
        _parent = principal
        SetWorkingSites()
        AddHandler Valvivio.DAL.JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf SiteAddedToUserHandler
        AddHandler Valvivio.DAL.JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf SiteRemovedFromUserHandler
    End Sub

#End Region 'Constructors

#Region " Methods "

#Region " Standard "

    ''' <summary>
    ''' Nothing is added to the collection until the ID list is stored and the new site's person and
    ''' credential settings are populated, so an exception from those calls leaves the collection
    ''' unchanged.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As Site)
        'Usage of NoFeaturePermission when User is not of type ValvivioPrincipal or are using a NetworkCredential
        If Not (TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal) Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If item Is Nothing Then Throw New ArgumentNullException(CStr(Nothing), "Please provide a site")
        If MyBase.Contains(item) Then Throw New ArgumentException("This site already exists")

        ' The new site's ID goes first, then the existing items' IDs, skipping any already
        ' present.
        _workingSiteIDs.Clear()
        _workingSiteIDs.Add(item.ID)

        Dim loc_site As Site = Nothing
        For Each loc_site In MyBase.Items
            If Not _workingSiteIDs.Contains(loc_site.ID) Then
                _workingSiteIDs.Add(loc_site.ID)
            End If
        Next

        'Data layer (Update)
        DAL.JoinValvivioPrincipalWorkingSites.SetWorkingSites(_parent.ID, _parent.SessionID, _workingSiteIDs)
        ' Settings are populated only for the added site; existing sites are left as they are.
        DAL.JoinPersonSettingsBySite.PopulatePersonSettingsBySite(_parent, item.ID)
        DAL.JoinCredentialSettingsBySite.PopulateCredentialSettingsBySite(_parent, item.ID)

        'System.Collections.ObjectModel.Collection(Of Site) (Update)
        MyBase.Add(item)

        'ValvivioPrincipal (Update)
        If _parent.PeopleAreLoaded Then
            _parent.People.RefreshSites()
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the site was actually removed from the collection. If it is the last
    ''' working site, the list is refilled with the other enrolled sites instead of being emptied.
    ''' </summary>
    Public Overloads Function Remove(ByVal item As Site) As Boolean
        'Usage of NoFeaturePermission when User is not of type ValvivioPrincipal or are using a NetworkCredential
        If Not (TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal) Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        If item Is Nothing Then Throw New ArgumentNullException(CStr(Nothing), "Please provide a site")
        If Not MyBase.Contains(item) Then Throw New ArgumentException("This site is not in the list")

        Dim doNotRemoveFromCollection As Boolean = False

        ' Example: enrolled A, B, C with only A working; removing A sets IDs to B, C, calls Add
        ' for B and C (each Add stores its own ID list), then recomputes the IDs as B, C, stores
        ' them and removes A.
        If Me.Items.Count = 1 Then
            doNotRemoveFromCollection = True

            'set new time cache of working sites, only enrolled sites
            _workingSiteIDs.Clear()
            For Each site As Site In _parent.EnrolledSites
                If Not site.Equals(item) Then
                    _workingSiteIDs.Add(site.ID)
                    If Not MyBase.Contains(site) Then
                        ' Any exception from Add is discarded so the loop moves on to the next
                        ' enrolled site.
                        Try
                            Add(site)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
            ' When the item is the only enrolled site, the count stays 1,
            ' doNotRemoveFromCollection stays True and no further write happens here.
            If Me.Items.Count > 1 Then
                doNotRemoveFromCollection = False
                _workingSiteIDs.Clear()
                For Each site As Site In Me.Items
                    If Not site.Equals(item) Then _workingSiteIDs.Add(site.ID)
                Next
                DAL.JoinValvivioPrincipalWorkingSites.SetWorkingSites(_parent.ID, _parent.SessionID, _workingSiteIDs)
            End If
        Else
            'set new time cache of working sites, but avoid enrolled sites that are not set as working sites
            _workingSiteIDs.Clear()
            ' More than one working site: the stored IDs become the remaining items, without
            ' adding enrolled sites that are not working sites.
            For Each site As Site In Me.Items
                If Not site.Equals(item) Then
                    _workingSiteIDs.Add(site.ID)
                End If
            Next
            DAL.JoinValvivioPrincipalWorkingSites.SetWorkingSites(_parent.ID, _parent.SessionID, _workingSiteIDs)
        End If

        Dim loc_finished As Boolean = False

        'if collection count is 1, means only one is left ... in the Preferences
        If Not doNotRemoveFromCollection OrElse Not _parent.EnrolledSites.Contains(item) Then
            ' Skipped only when the item was the last working site, no other site could be added,
            ' and the item is enrolled, so the list never becomes empty through this path.
            loc_finished = MyBase.Remove(item)
        End If

        'refresh working site information downline
        If _parent.PeopleAreLoaded Then
            _parent.People.RefreshSites()
        End If

        Return loc_finished
    End Function

    ''' <summary>
    ''' Always returns True. Duplicate IDs in the input count once.
    ''' </summary>
    Public Overloads Function Reset(items As List(Of Site)) As Boolean

        'Usage of NoFeaturePermission when User is not of type ValvivioPrincipal or are using a NetworkCredential
        If Not (TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal) Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        If items Is Nothing Then Throw New ArgumentNullException(CStr(Nothing), "Please provide a the sites")
        Dim loc_IDs As New List(Of Guid)
        For Each site As Site In items
            If Not loc_IDs.Contains(site.ID) Then
                loc_IDs.Add(site.ID)
            End If
        Next

        ' An empty list, or one whose distinct count equals the enrolled count, selects every
        ' enrolled site. Only the counts are compared: with 2 enrolled sites, passing X and Y
        ' (neither enrolled) still takes this branch.
        If loc_IDs.Count = 0 OrElse loc_IDs.Count = Parent.EnrolledSites.Count Then
            'Take All Working Sites When no List Provided
            _workingSiteIDs.Clear()
            For Each site As Site In _parent.EnrolledSites
                _workingSiteIDs.Add(site.ID)
                ' This branch only adds sites; items already in the collection that are not
                ' enrolled stay in it.
                If Not Me.Contains(site) Then
                    Try
                        MyBase.Add(site)
                    Catch ex As Exception

                    End Try
                End If
            Next
        Else
            'Set the New Ids
            _workingSiteIDs.Clear()
            _workingSiteIDs.AddRange(loc_IDs)

            ' ToList materializes the query first, so items are removed without enumerating the
            ' collection being changed.
            For Each site As Site In (From s As Site In MyBase.Items Where Not _workingSiteIDs.Contains(s.ID) Select s).ToList
                MyBase.Remove(site)
            Next

            For Each site As Site In items
                If Not Me.Contains(site) Then
                    MyBase.Add(site)
                End If
            Next
        End If

        'Sites in the data layer
        DAL.JoinValvivioPrincipalWorkingSites.SetWorkingSites(_parent.ID, _parent.SessionID, _workingSiteIDs)

        ''refresh working site information downline
        If _parent.PeopleAreLoaded Then
            ' Settings are repopulated for every working site, not only the new ones, and only
            ' when People are loaded.
            For Each site As Guid In _workingSiteIDs
                DAL.JoinPersonSettingsBySite.PopulatePersonSettingsBySite(_parent, site)
                DAL.JoinCredentialSettingsBySite.PopulateCredentialSettingsBySite(_parent, site)
            Next

            _parent.People.RefreshSites()
        End If

        RaiseEvent FilterReset()
        Return True
    End Function

#End Region 'Standard

    ''' <summary>
    ''' With clearAllSites True the stored list becomes empty, which Dispose relies on. Without
    ''' preferred sites, enrolled sites go straight into Items, bypassing Add's checks and per-site
    ''' settings calls. With preferred sites only the IDs are set, because the items were passed to
    ''' the base constructor.
    ''' </summary>
    Private Sub SetWorkingSites(Optional ByVal clearAllSites As Boolean = False)
        If _parent IsNot Nothing Then
            _workingSiteIDs.Clear()

            If Not clearAllSites Then
                If _parent.Preferences.PreferredSites Is Nothing OrElse _parent.Preferences.PreferredSites.Count = 0 Then
                    'Take All Working Sites When no List Provided
                    For Each site As Site In _parent.EnrolledSites
                        _workingSiteIDs.Add(site.ID)
                        Me.Items.Add(site)
                    Next
                Else
                    'Set the New Ids
                    For Each site As Site In _parent.Preferences.PreferredSites
                        _workingSiteIDs.Add(site.ID)
                    Next
                End If
            End If

            'Sites in the data layer
            DAL.JoinValvivioPrincipalWorkingSites.SetWorkingSites(_parent.ID, _parent.SessionID, _workingSiteIDs)
        End If
    End Sub

    Private Sub CleanOrphanedWorkingSites()
        DAL.JoinValvivioPrincipalWorkingSites.CleanOrphanedWorkingSites()
    End Sub

    ''' <summary>
    ''' Clear leaves _workingSiteIDs as it is, but each later Add or Reset rebuilds it. Every Add
    ''' here stores its own ID list, so the data layer is written once per preferred site.
    ''' </summary>
    Public Sub ResetWorkingSitesFromPreferences()
        If Parent Is Nothing OrElse Not (TypeOf (Parent) Is ValvivioPrincipal) OrElse Not (TypeOf (Thread.CurrentPrincipal) Is Valvivio.ValvivioPrincipal) Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        Me.Clear()
        If Parent.Preferences.PreferredSites Is Nothing OrElse Parent.Preferences.PreferredSites.Count = 0 Then
            ' No preferences: Reset with an empty list falls back to all enrolled sites.
            Reset(New List(Of Site))
            Exit Sub
        End If
        For Each site As Site In Parent.Preferences.PreferredSites
            Me.Add(site)
        Next
    End Sub

    ''' <summary>
    ''' Shared, so it can prepare the working-site table from stored preferences before any list
    ''' instance exists. Without a preferences row nothing is initialized. A null PreferencesXML
    ''' initializes the table with an empty ID list.
    ''' </summary>
    Friend Shared Sub InitializeWorkingSites(ByVal principalID As Guid, sessionID As Guid)
        'Users sites data table (from user principal preferences)
        Dim loc_usersDataRow As DataRow = DAL.ValvivioPrincipalPreferences.GetPreferences(principalID)
        If loc_usersDataRow Is Nothing Then Exit Sub
        Dim loc_workingIDs As New List(Of Guid)
        Dim loc_sitesXML = loc_usersDataRow("PreferencesXML")
        If Not IsDBNull(loc_sitesXML) Then
            Dim PrincipalPreferencesXMLSerializer As New System.Xml.Serialization.XmlSerializer(GetType(SerializerClasses.SerializedValvivioPrincipalPreferences))
            ' PreferencesXML is read as a byte array and deserialized with XmlSerializer to get
            ' the preferred site IDs.
            Dim reader As New System.IO.MemoryStream(DirectCast(loc_usersDataRow("PreferencesXML"), Byte()))
            Dim sSitesXML As SerializerClasses.SerializedValvivioPrincipalPreferences = TryCast(PrincipalPreferencesXMLSerializer.Deserialize(reader), SerializerClasses.SerializedValvivioPrincipalPreferences)
            For Each id As Guid In sSitesXML.PreferredSites
                loc_workingIDs.Add(id)
            Next
        End If

        DAL.JoinValvivioPrincipalWorkingSites.InitializeWorkingSitesTable(principalID, sessionID, loc_workingIDs)
    End Sub

#Region " Eventhandlers "

    Private Sub SiteAddedToUserHandler(joinRow As DataRow, siteRow As DataRow)
        If joinRow IsNot Nothing Then
            Dim thisPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            ' The row must belong to this list's principal, and the current thread must run
            ' under a ValvivioPrincipal.
            If thisPrincipal IsNot Nothing AndAlso Object.Equals(_parent.ID, joinRow("ValvivioPrincipal_ID")) Then
                Dim loc_site As Site = (From se As Site In thisPrincipal.EnrolledSites Where Object.Equals(se.ID, joinRow("Site_ID"))).FirstOrDefault
                ' The site is added only when the list held every enrolled site except the new
                ' one. Example: 4 enrolled including the new site, 3 working sites → Add. A user
                ' working with a subset keeps that subset.
                If loc_site IsNot Nothing AndAlso Me.Items.Count = thisPrincipal.EnrolledSites.Count - 1 Then
                    Me.Add(loc_site)
                End If
            End If
        End If
    End Sub

    Private Sub SiteRemovedFromUserHandler(row As DataRow)
        ' A deleted DataRow exposes its values only through the Original version, and reading
        ' Current on it throws, so deleted and modified rows are read as they were before the
        ' change.
        Dim loc_RowVersion As DataRowVersion = DataRowVersion.Current
        If row Is Nothing Then
            Exit Sub
        ElseIf row.RowState = DataRowState.Deleted OrElse row.RowState = DataRowState.Modified Then
            loc_RowVersion = DataRowVersion.Original
        End If

        If Object.Equals(_parent.ID, row("ValvivioPrincipal_ID", loc_RowVersion)) Then
            ' Searches the working sites, so enrollments that were never working sites are
            ' ignored.
            Dim loc_site As Site = (From se As Site In Me.Items Where Object.Equals(se.ID, row("Site_ID", loc_RowVersion))).FirstOrDefault
            If loc_site IsNot Nothing Then
                ' Goes through Remove, so the permission check and the last-site rule apply here
                ' too.
                Me.Remove(loc_site)
            End If
        End If
    End Sub

#End Region 'Eventhandlers

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The empty list is stored and orphans are cleaned while _parent is still set, because
        ' SetWorkingSites needs it. The handlers are removed so the shared DAL events no longer
        ' reference this instance.
        If Not Me.disposedValue Then
            If disposing Then
                ' All Property Backing fields that are disposable
                SetWorkingSites(True)
                CleanOrphanedWorkingSites()

                'Remove Eventhandlers
                RemoveHandler DAL.JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf SiteAddedToUserHandler
                RemoveHandler DAL.JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf SiteRemovedFromUserHandler
            End If

            ' Items are cleared and _parent released even when disposing is False, which skips the
            ' data-layer calls.
            If Me.Items IsNot Nothing Then
                Me.Items.Clear()
            End If
            _parent = Nothing
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

#End Region 'Methods

End Class
