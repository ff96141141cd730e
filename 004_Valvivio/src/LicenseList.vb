Imports System.ComponentModel
Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.HelperClasses

''' <summary>
''' One of the two licence lists of SoftwareRegistration: the module licences (Basic, Enterprise,
''' Web, ...) or the additional client, enterprise lockout and reverse network packs. Added and
''' removed licences are tracked until SoftwareRegistration saves them in its transaction; the
''' list follows the License table through the DAL's added and removed events.
''' </summary>
Public Class LicenseList
    Inherits MTObservableCollection(Of License)

#Region "Fields"

    Private Shared ReadOnly ModuleLicenseTypes As LicenseType() = {LicenseType.Basic, LicenseType.Enterprise, LicenseType.Web, LicenseType.Video, LicenseType.SDK,
                                                                     LicenseType.ActiveDirectory, LicenseType.Intrusion, LicenseType.CardScanning, LicenseType.FullSQL}

    Private Shared ReadOnly AdditionalLicenseTypes As LicenseType() = {LicenseType.AdditionalSingleClient, LicenseType.AdditionalFivePackClient, LicenseType.AdditionalTenPackClient,
                                                                         LicenseType.EnterpriseSingleClient, LicenseType.EnterpriseFivePackClient, LicenseType.EnterpriseTenPackClient,
                                                                         LicenseType.ReverseNetworkSingle, LicenseType.ReverseNetworkFivePack, LicenseType.ReverseNetworkTenPack}

    Private _additional As Boolean
    Private _addedItems As New List(Of License)
    Private _deletedItems As New List(Of License)

    Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The additional licences when additional is True, the module licences otherwise.
    ''' </summary>
    Protected Friend Sub New(ByVal additional As Boolean)
        MyBase.New(If(additional, DAL.License.GetAdditionalLicenses(), DAL.License.GetLicenses()))
        _additional = additional
        For Each item As License In Items
            AddHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next
        AddHandler DAL.License.LicenseAdded, AddressOf LicenseAddedHandler
        AddHandler DAL.License.LicenseRemoved, AddressOf LicenseRemovedHandler
        AddHandler DAL.License.ModifiedLicenseRemoved, AddressOf ModifiedLicenseRemovedHandler
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property WasModified() As Boolean
        Get
            Return _addedItems.Count > 0 OrElse _deletedItems.Count > 0 OrElse Items.Any(Function(l) l.WasModified)
        End Get
    End Property

    ''' <summary>
    ''' Whether a licence of this type belongs in this list.
    ''' </summary>
    Private Function Holds(ByVal type As LicenseType) As Boolean
        If _additional Then Return AdditionalLicenseTypes.Contains(type)
        Return ModuleLicenseTypes.Contains(type)
    End Function

#End Region

#Region "Collection Changes"

    ''' <summary>
    ''' A new, unsaved licence of the given type, listed at once and written by the next save.
    ''' Needs the Master role.
    ''' </summary>
    Public Function Create(ByVal type As LicenseType) As License
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Master") Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        Dim item As New License(type)
        _addedItems.Add(item)
        AddHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        MyBase.InsertItem(Items.Count, item)
        Return item
    End Function

    ''' <summary>
    ''' Needs the Master role. A licence never saved just leaves the list; a saved one is deleted
    ''' by the next save. License.Delete refuses registered and module licences, which then stay.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Master") Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        Dim item As License = Items(index)
        If _addedItems.Contains(item) Then
            _addedItems.Remove(item)
        Else
            item.Delete()
            _deletedItems.Add(item)
        End If
        RemoveHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        MyBase.RemoveItem(index)
    End Sub

#End Region

#Region "Saving"

    ''' <summary>
    ''' Writes deleted, added and changed licences in the caller's transaction.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each item As License In _deletedItems
            item.Save(transaction)
        Next
        For Each item As License In Items
            item.Save(transaction)
        Next
    End Sub

    ''' <summary>
    ''' After a committed save: deleted licences are gone for good, the others keep what was
    ''' written.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each item As License In _deletedItems
            item.AcceptChanges()
        Next
        For Each item As License In Items
            If item.WasModified Then item.AcceptChanges()
        Next
        _addedItems.Clear()
        _deletedItems.Clear()
    End Sub

    ''' <summary>
    ''' After a committed registration: the licences registered by it keep their new state.
    ''' Licences changed but not registered stay modified.
    ''' </summary>
    Friend Sub AcceptRegisterChanges()
        For Each item As License In Items
            If item.IsRegistered AndAlso item.WasModified Then item.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' Drops every pending change: added licences leave, removed ones come back, edits and unlock
    ''' codes are undone. A licence unchanged since its save keeps the unlock code typed for it, so
    ''' the reload after the save that registering begins with leaves it for the check.
    ''' </summary>
    Public Sub RejectChanges()
        For Each item As License In _addedItems
            Dim index As Integer = Items.IndexOf(item)
            If index >= 0 Then MyBase.RemoveItem(index)
            RemoveHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next
        For Each item As License In _deletedItems
            item.RejectChanges()
            AddHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
            MyBase.InsertItem(Items.Count, item)
        Next
        _addedItems.Clear()
        _deletedItems.Clear()
        For Each item As License In Items
            If item.WasModified Then item.RejectChanges()
        Next
    End Sub

    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim valid As Boolean = True
        For Each item As License In Items
            valid = item.Validate(validationErrors) And valid
        Next
        Return valid
    End Function

    Public Function ValidateForRegistration(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim valid As Boolean = True
        For Each item As License In Items
            valid = item.ValidateForRegistration(validationErrors) And valid
        Next
        Return valid
    End Function

    ''' <summary>
    ''' Registers every licence that has a body and an unlock code, in the caller's transaction.
    ''' Enterprise lockout licences go to the given panels in turn, one panel per licence seat.
    ''' A wrong unlock code adds a validation error.
    ''' </summary>
    Protected Friend Sub Register(ByVal machineKey As String, ByVal validationErrors As List(Of ValvivioValidationError), ByVal ownerIDs As List(Of Guid), ByVal transaction As DbTransaction)
        Dim ownerIndex As Integer = 0
        For Each item As License In Items
            item.Register(machineKey, validationErrors, ownerIDs, ownerIndex, transaction)
        Next
    End Sub

#End Region

#Region "Refresh"

    ''' <summary>
    ''' Reloads the License table; licences added or removed elsewhere join or leave the list
    ''' through the DAL events. Without keepChanges, pending changes are dropped first.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        If Not keepChanges Then RejectChanges()

        Dim maxRowVersion As Long = DAL.License.GetMaxRowVersion()
        DAL.License.Populate(keepChanges, (From l As License In Items Where l.WasModified Select l.ID).ToList())

        For Each item As License In Items.ToArray()
            item.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Private Sub LicenseAddedHandler(ByVal row As DataRow)
        If Not Holds(CType(row("LicenseType"), LicenseType)) Then Exit Sub
        If Items.Any(Function(l) Object.Equals(l.ID, row("ID"))) Then Exit Sub
        Dim item As New License(row)
        AddHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        MyBase.InsertItem(Items.Count, item)
    End Sub

    Private Sub LicenseRemovedHandler(ByVal id As Guid)
        Dim item As License = Items.FirstOrDefault(Function(l) Object.Equals(l.ID, id))
        If item Is Nothing Then Exit Sub
        RemoveHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        MyBase.RemoveItem(Items.IndexOf(item))
    End Sub

    ''' <summary>
    ''' A licence deleted elsewhere that is registered or edited here keeps its values on a
    ''' detached copy of its row, so the next save writes it again.
    ''' </summary>
    Private Sub ModifiedLicenseRemovedHandler(ByVal row As DataRow)
        Dim item As License = Items.FirstOrDefault(Function(l) Object.Equals(l.ID, row("ID")))
        If item IsNot Nothing Then item.ChangeRow(row)
    End Sub

    Private Sub ChildPropertyChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        RaiseEvent ChildPropertyChanged(sender, e)
    End Sub

#End Region

End Class
