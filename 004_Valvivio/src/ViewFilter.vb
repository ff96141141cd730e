Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' How the events of a setting are shown to some users: with a priority, a sound and a text
''' colour, within a time zone.
''' </summary>
Public Class ViewFilter
    Inherits UniqueBase

    Protected Shared ReadOnly PriorityEventArgs As New PropertyChangedEventArgs("Priority")
    Protected Shared ReadOnly SoundEventArgs As New PropertyChangedEventArgs("Sound")
    Protected Shared ReadOnly TimeZoneEventArgs As New PropertyChangedEventArgs("TimeZone")
    Protected Shared ReadOnly TextColorEventArgs As New PropertyChangedEventArgs("TextColor")

    ''' <summary>
    ''' Raised when a user is added to or removed from Users.
    ''' </summary>
    Friend Event ItemChanged(ByVal sender As Object)

    Private _users As ObservableCollection(Of ValvivioPrincipal)
    Private _usersChanged As Boolean
    Private _linkRow As DataRow

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
    End Sub

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.ViewFilter.Create(), parentTransactionSettings)
        DAL.ViewFilter.Add(_row)
    End Sub

#Region "Properties"

    Private ReadOnly Property ParentSite() As Site
        Get
            Return DirectCast(DirectCast(Parent, TransactionSettings).Parent, Site)
        End Get
    End Property

    ''' <summary>
    ''' One of the priorities of the setting's site; Nothing when none is chosen.
    ''' </summary>
    Public Property Priority() As Priority
        Get
            If IsDBNull(_row("Priority_ID")) Then Return Nothing
            Return ParentSite.Priorities.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Priority_ID")))
        End Get
        Set(ByVal value As Priority)
            _propertyHistory.Add("Priority", Priority, Me, False, "", True, Nothing)
            _row("Priority_ID") = If(value Is Nothing, CObj(DBNull.Value), value.ID)
            OnPropertyChanged(PriorityEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' One of the sounds of the setting's site; Nothing for silence.
    ''' </summary>
    Public Property Sound() As Sound
        Get
            If IsDBNull(_row("Sound_ID")) Then Return Nothing
            Return ParentSite.Sounds.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Sound_ID")))
        End Get
        Set(ByVal value As Sound)
            _propertyHistory.Add("Sound", Sound, Me, False, "", True, Nothing)
            _row("Sound_ID") = If(value Is Nothing, CObj(DBNull.Value), value.ID)
            OnPropertyChanged(SoundEventArgs)
        End Set
    End Property

    Public Property TimeZone() As TimeZone
        Get
            If IsDBNull(_row("TimeZone_ID")) Then Return Nothing
            Return ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("TimeZone_ID")))
        End Get
        Set(ByVal value As TimeZone)
            _propertyHistory.Add("TimeZone", TimeZone, Me, False, "", True, Nothing)
            _row("TimeZone_ID") = If(value Is Nothing, CObj(DBNull.Value), value.ID)
            OnPropertyChanged(TimeZoneEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The colour the events are written in, as "#AARRGGBB".
    ''' </summary>
    Public Property TextColor() As String
        Get
            Return If(IsDBNull(_row("TextColor")), Nothing, _row("TextColor").ToString)
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("TextColor", TextColor, Me, False, "", True, Nothing)
            _row("TextColor") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(TextColorEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The users the filter applies to, among the users the signed-in user may see. Changes are
    ''' written with the next save.
    ''' </summary>
    Public ReadOnly Property Users() As ObservableCollection(Of ValvivioPrincipal)
        Get
            If _users Is Nothing Then
                Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
                Dim principalIDs As List(Of Guid) = If(IsNew, New List(Of Guid), DAL.ViewFilterPrincipals.GetPrincipalIDs(ID))
                _users = New ObservableCollection(Of ValvivioPrincipal)(
                    If(principal Is Nothing, Enumerable.Empty(Of ValvivioPrincipal)(), principal.Principals.Where(Function(x) principalIDs.Contains(x.ID))))
                AddHandler _users.CollectionChanged, AddressOf UsersChanged
            End If
            Return _users
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return MyBase.WasModified OrElse _usersChanged
        End Get
    End Property

    Private ReadOnly Property LinkRow() As DataRow
        Get
            If _linkRow Is Nothing Then
                Dim settingsID As Guid = DirectCast(Parent, TransactionSettings).ID
                _linkRow = DAL.JoinTransactionSettingsViewFilters.Find(settingsID, ID)
                If _linkRow Is Nothing Then _linkRow = DAL.JoinTransactionSettingsViewFilters.Create(settingsID, ID)
            End If
            Return _linkRow
        End Get
    End Property

#End Region

#Region "Validation"

    ''' <summary>
    ''' Besides the rules of the properties: the setting has one view filter per priority.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        Dim countBefore As Integer = validationErrors.Count

        MyBase.Validate(validationErrors)

        If Not IsDBNull(_row("Priority_ID")) AndAlso
           DirectCast(Parent, TransactionSettings).ViewFilters.Any(Function(x) x IsNot Me AndAlso Object.Equals(x._row("Priority_ID"), _row("Priority_ID"))) Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Priority"}, Utils.GetDataValidationResource("ViewFilterForThisPriorityExists")))
        End If

        Return validationErrors.Count = countBefore
    End Function

#End Region

#Region "Saving"

    ''' <summary>
    ''' Writes the filter, its users when they were changed, and its link to the setting. Deleting
    ''' the link also deletes the filter's users in the database.
    ''' </summary>
    Friend Sub Save(ByVal transaction As Common.DbTransaction)
        ' An unsaved filter that was removed again has left its table: nothing to write.
        If _row.RowState = DataRowState.Detached Then Return

        If _row.RowState = DataRowState.Deleted Then
            DAL.ViewFilter.Save(_row, transaction)
            DAL.JoinTransactionSettingsViewFilters.Save(LinkRow, transaction)
            Return
        End If

        DAL.ViewFilter.Save(_row, transaction)
        DAL.JoinTransactionSettingsViewFilters.Save(LinkRow, transaction)
        If _usersChanged Then DAL.ViewFilterPrincipals.Save(ID, _users.Select(Function(x) x.ID).ToList(), transaction)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.Common.DeleteRow(LinkRow)
        MyBase.Delete()
    End Sub

    Friend Overrides Sub AcceptChanges()
        DAL.Common.AcceptChanges(LinkRow)
        _usersChanged = False
        MyBase.AcceptChanges()
    End Sub

    Public Overrides Sub RejectChanges()
        DAL.Common.RejectChanges(LinkRow)
        If _users IsNot Nothing Then
            RemoveHandler _users.CollectionChanged, AddressOf UsersChanged
            _users = Nothing
        End If
        _usersChanged = False
        MyBase.RejectChanges()
        RaisePropertyChangedEvents()
    End Sub

#End Region

    Private Sub UsersChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        _usersChanged = True
        RaiseEvent ItemChanged(Me)
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(PriorityEventArgs)
        OnPropertyChanged(SoundEventArgs)
        OnPropertyChanged(TimeZoneEventArgs)
        OnPropertyChanged(TextColorEventArgs)
    End Sub

End Class
