Imports System.Threading
Imports System.Security
Imports Valvivio.DAL

''' <summary>
''' The sites a user is enrolled in. The list follows the user's links in ValvivioPrincipalSites:
''' links found by a reload add their sites, links gone from the database remove them. Sites
''' added to or removed from the list of a user being edited are written by the user's Save.
''' </summary>
Public Class SiteList
    Inherits HelperClasses.MTObservableCollection(Of Site)
    Implements IDisposable

#Region "Fields"
    Private _principal As ValvivioPrincipal
    ''' <summary>
    ''' Link rows of assignments not yet saved, by site.
    ''' </summary>
    Private _addedLinks As New Dictionary(Of Site, DataRow)
    Private _removedLinks As New Dictionary(Of Site, DataRow)
    ''' <summary>
    ''' Link rows written for new sites while they are being saved.
    ''' </summary>
    Private _newSiteLinks As New Dictionary(Of Site, DataRow)
#End Region

#Region "Constructors"
    Protected Friend Sub New(ByVal principal As ValvivioPrincipal)
        MyBase.New()
        _principal = principal
        AddHandler JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf SiteAddedToUserHandler
        AddHandler JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf SiteRemovedFromUserHandler
        If Not principal.IsNew Then Refresh(False)
    End Sub
#End Region

#Region "Loading"
    ''' <summary>
    ''' Reloads the user's links and brings the list in line with them.
    ''' </summary>
    Public Sub Refresh(ByVal preserveChanges As Boolean)
        JoinValvivioPrincipalSites.Populate(_principal.ID, preserveChanges)

        Dim links As DataTable = DAL.Common.ds.Tables("ValvivioPrincipalSites")
        Dim siteRows As DataTable = DAL.Common.ds.Tables("Site")
        If links Is Nothing OrElse siteRows Is Nothing OrElse links.Columns.Count = 0 OrElse siteRows.Columns.Count = 0 Then Exit Sub

        For Each link As DataRow In links.Select(String.Format("ValvivioPrincipal_ID = '{0}'", _principal.ID))
            Dim siteRow As DataRow = siteRows.Rows.Find(link("Site_ID"))
            If siteRow IsNot Nothing Then AddLinkedSite(siteRow)
        Next
    End Sub

    ''' <summary>
    ''' The shared site object of the row, made and listed in ApplicationSettings.Sites when it is
    ''' the first time the row is seen, added here.
    ''' </summary>
    Private Sub AddLinkedSite(ByVal siteRow As DataRow)
        Dim site As Site = ApplicationSettings.Sites.FirstOrDefault(Function(s) Object.Equals(s.ID, siteRow("ID")))
        If site Is Nothing Then
            site = New Site(siteRow)
            ApplicationSettings.Sites.Add(site)
        End If
        If Not Contains(site) Then MyBase.Add(site)
    End Sub

    Private Sub SiteAddedToUserHandler(ByVal joinRow As DataRow, ByVal siteRow As DataRow)
        If Object.Equals(joinRow("ValvivioPrincipal_ID"), _principal.ID) Then AddLinkedSite(siteRow)
    End Sub

    Private Sub SiteRemovedFromUserHandler(ByVal row As DataRow)
        ' A deleted or changed link is read in the version it was loaded with.
        Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
        If Not Object.Equals(row("ValvivioPrincipal_ID", version), _principal.ID) Then Exit Sub
        Dim site As Site = Items.FirstOrDefault(Function(s) Object.Equals(s.ID, row("Site_ID", version)))
        If site Is Nothing Then Exit Sub
        _addedLinks.Remove(site)
        _removedLinks.Remove(site)
        MyBase.Remove(site)
    End Sub
#End Region

#Region "New and deleted sites"
    ''' <summary>
    ''' A new, unsaved site, listed at once. When it is saved the user is enrolled in it in the
    ''' same transaction; when it is rejected it leaves the list.
    ''' </summary>
    Public Function Create() As Site
        Dim site As New Site()
        AddHandler site.NewSiteSaving, AddressOf NewSiteSavingHandler
        AddHandler site.NewSiteWasAccepted, AddressOf NewSiteWasAcceptedHandler
        AddHandler site.NewSiteWasRejected, AddressOf NewSiteWasRejectedHandler
        MyBase.Add(site)
        Return site
    End Function

    Private Sub NewSiteSavingHandler(ByVal sender As Site, ByVal transaction As System.Data.Common.DbTransaction)
        Dim link As DataRow = Nothing
        If Not _newSiteLinks.TryGetValue(sender, link) OrElse link.RowState = DataRowState.Detached Then
            link = JoinValvivioPrincipalSites.Create(_principal.ID, sender.ID)
            _newSiteLinks(sender) = link
        End If
        JoinValvivioPrincipalSites.Save(link, transaction)
    End Sub

    Private Sub NewSiteWasAcceptedHandler(ByVal sender As Site)
        Dim link As DataRow = Nothing
        If _newSiteLinks.TryGetValue(sender, link) Then JoinValvivioPrincipalSites.AcceptChanges(link)
        ReleaseNewSite(sender)
    End Sub

    Private Sub NewSiteWasRejectedHandler(ByVal sender As Site)
        Dim link As DataRow = Nothing
        If _newSiteLinks.TryGetValue(sender, link) AndAlso link.RowState <> DataRowState.Detached Then JoinValvivioPrincipalSites.RejectChanges(link)
        ReleaseNewSite(sender)
        MyBase.Remove(sender)
    End Sub

    Private Sub ReleaseNewSite(ByVal site As Site)
        RemoveHandler site.NewSiteSaving, AddressOf NewSiteSavingHandler
        RemoveHandler site.NewSiteWasAccepted, AddressOf NewSiteWasAcceptedHandler
        RemoveHandler site.NewSiteWasRejected, AddressOf NewSiteWasRejectedHandler
        _newSiteLinks.Remove(site)
    End Sub

    ''' <summary>
    ''' Deletes the site (see Site.Delete for who may) and removes it from the list.
    ''' </summary>
    Public Function Delete(ByVal site As Site) As Boolean
        site.Delete()
        ApplicationSettings.Sites.Remove(site)
        Return MyBase.Remove(site)
    End Function

    ''' <summary>
    ''' Drops new sites that were never saved and unsaved assignments.
    ''' </summary>
    Public Sub RejectChanges()
        For Each site As Site In Items.Where(Function(s) s.IsNew).ToList
            site.RejectChanges()
        Next
        RejectAssignments()
    End Sub
#End Region

#Region "Assignments"
    ''' <summary>
    ''' Enrolls the user being edited in the site; written by the user's Save. Needs Edit-Users.
    ''' </summary>
    Public Overloads Sub Add(ByVal site As Site)
        CheckAssignmentPermission()
        If site Is Nothing OrElse Contains(site) Then Exit Sub
        If _removedLinks.ContainsKey(site) Then
            If _removedLinks(site).RowState <> DataRowState.Detached Then _removedLinks(site).RejectChanges()
            _removedLinks.Remove(site)
        Else
            _addedLinks(site) = JoinValvivioPrincipalSites.Create(_principal.ID, site.ID)
        End If
        MyBase.Add(site)
    End Sub

    ''' <summary>
    ''' Takes the user being edited off the site; written by the user's Save. Needs Edit-Users.
    ''' </summary>
    Public Overloads Function Remove(ByVal site As Site) As Boolean
        CheckAssignmentPermission()
        If site Is Nothing OrElse Not Contains(site) Then Return False
        If _addedLinks.ContainsKey(site) Then
            If _addedLinks(site).RowState <> DataRowState.Detached Then _addedLinks(site).RejectChanges()
            _addedLinks.Remove(site)
        Else
            Dim link As DataRow = JoinValvivioPrincipalSites.Find(_principal.ID, site.ID)
            If link IsNot Nothing Then
                link.Delete()
                _removedLinks(site) = link
            End If
        End If
        Return MyBase.Remove(site)
    End Function

    ''' <summary>
    ''' No one changes his own enrolments, and others' need Edit-Users (or Add-Users while the
    ''' user is new).
    ''' </summary>
    Private Sub CheckAssignmentPermission()
        Dim current As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If current Is Nothing OrElse current.ID = _principal.ID OrElse
           Not (current.IsInRole("Master") OrElse current.IsInRole("Edit-Users") OrElse (_principal.IsNew AndAlso current.IsInRole("Add-Users"))) Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
    End Sub

    Friend ReadOnly Property AssignmentsWereModified As Boolean
        Get
            Return _addedLinks.Count > 0 OrElse _removedLinks.Count > 0
        End Get
    End Property

    Friend Sub SaveAssignments(ByVal transaction As System.Data.Common.DbTransaction)
        For Each link As DataRow In _addedLinks.Values.Concat(_removedLinks.Values)
            JoinValvivioPrincipalSites.Save(link, transaction)
        Next
    End Sub

    Friend Sub AcceptAssignments()
        For Each link As DataRow In _addedLinks.Values.Concat(_removedLinks.Values)
            If link.RowState <> DataRowState.Detached Then JoinValvivioPrincipalSites.AcceptChanges(link)
        Next
        _addedLinks.Clear()
        _removedLinks.Clear()
    End Sub

    ''' <summary>
    ''' Puts the list back as it was loaded: added sites leave it, removed sites return.
    ''' </summary>
    Friend Sub RejectAssignments()
        For Each pair As KeyValuePair(Of Site, DataRow) In _addedLinks
            If pair.Value.RowState <> DataRowState.Detached Then pair.Value.RejectChanges()
            Items.Remove(pair.Key)
        Next
        For Each pair As KeyValuePair(Of Site, DataRow) In _removedLinks
            If pair.Value.RowState <> DataRowState.Detached Then pair.Value.RejectChanges()
            If Not Items.Contains(pair.Key) Then Items.Add(pair.Key)
        Next
        _addedLinks.Clear()
        _removedLinks.Clear()
    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue AndAlso disposing Then
            RemoveHandler JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf SiteAddedToUserHandler
            RemoveHandler JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf SiteRemovedFromUserHandler
            For Each site As Site In _newSiteLinks.Keys.ToList
                ReleaseNewSite(site)
            Next
            _principal = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
