' Wraps one data row that ties a person to a site, exposing that site, an intrusion user number
' and the per-site optional field values, and writing them inside a caller's database transaction.
' Site is looked up lazily among the current principal's enrolled sites by the row's Site_ID, and
' SiteFields is built only once a visible site exists, with its events relayed upward. Save writes
' an audit transaction and the row under role checks. AcceptChanges or RejectChanges must follow
' to clear the property history and dispose the pending audit transactions. Delete records a
' removal audit and clears the fields, and RemoveDeletedRow later drops the row from its table.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Valvivio.Enums

<System.Runtime.Serialization.DataContract>
Public Class PersonSettingsBySite
    Inherits Base

    Implements INotifyPropertyChanged
    Implements IEquatable(Of PersonSettingsBySite)
    Implements IEquatable(Of Site)

#Region " Public Events "
    ''' <summary>
    ''' Relayed from SiteFields so that owners can watch field values without subscribing to each
    ''' list themselves.
    ''' </summary>
    Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

    Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
#End Region

#Region " Private Fields "
    Private _person As Person
    ''' <summary>
    ''' Removal audit built by Delete. While it is set, Save writes it in place of the add/update
    ''' audit and skips saving site fields.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Set only when the person is not in the common table, or when the blank constructor is given
    ''' an explicit table.
    ''' </summary>
    Protected Friend directTable As DataTable
    Private SiteValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Site"}
#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Cache only; the getter overwrites it from the row on every read.
    ''' </summary>
    Private _intrusionUser As Integer

    ''' <summary>
    ''' Taken from the base Parent, not from the _person field.
    ''' </summary>
    Public ReadOnly Property Person() As Person
        Get
            Return CType(Parent, Person)
        End Get
    End Property

    Private _site As Site

    <System.Runtime.Serialization.DataMember(Name:="Site")>
    Public Property Site() As Site
        Get
            ' A first read on a live row resolves Site_ID against the principal's enrolled sites.
            ' Otherwise the cached site is returned only while that principal is still enrolled in
            ' a site with the same ID. CurrentPrincipal must be a ValvivioPrincipal, or the cast
            ' throws.
            If _site Is Nothing AndAlso _row.RowState <> DataRowState.Deleted Then
                _site = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites().FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Site_ID")))
            ElseIf _site Is Nothing OrElse CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites().FirstOrDefault(Function(x) Object.Equals(x.ID, _site.ID)) Is Nothing Then
                Return Nothing
            End If

            Return _site
        End Get
        Private Set
        End Set
    End Property

    ''' <summary>
    ''' One shared args instance is reused for every IntrusionUser notification.
    ''' </summary>
    Protected Shared ReadOnly IntrusionUserEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("IntrusionUser")

    Public Property IntrusionUser() As Integer
        Get
            ' A deleted row's current values cannot be read, so deleted rows and DBNull both read
            ' as 0.
            _intrusionUser = If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("IntrusionUserNumber")), 0, _row("IntrusionUserNumber"))
            Return _intrusionUser
        End Get
        Set
            ' The value before the change goes into the property history for the audit record.
            Dim personOldTimeZone As Integer = Me.IntrusionUser
            _propertyHistory.Add("IntrusionUser", personOldTimeZone, Me)
            _intrusionUser = Value
            ' Zero means "none" and is stored as DBNull. Setting 0 writes DBNull, and the next
            ' read returns 0 again.
            If Value <> 0 Then
                _row("IntrusionUserNumber") = _intrusionUser
            Else
                _row("IntrusionUserNumber") = DBNull.Value
            End If
            OnPropertyChanged(IntrusionUserEventArgs)
        End Set
    End Property


    Private _siteFields As PersonOptionalFieldList

    <System.Runtime.Serialization.DataMember(Name:="SiteFields")>
    Public Property SiteFields() As PersonOptionalFieldList
        Get
            ' Built on first access once a site is visible, with its events hooked for relaying.
            If _siteFields Is Nothing AndAlso Site IsNot Nothing Then
                _siteFields = New PersonOptionalFieldList(Person, Site)
                AddHandler _siteFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
                AddHandler _siteFields.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
            End If
            ' Returns Nothing whenever the site is not visible, even if the list was already
            ' built.
            Return If(Site Is Nothing, Nothing, _siteFields)

        End Get
        Private Set
        End Set
    End Property
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Wraps an existing row; the table is kept as directTable only when the person is not in the
    ''' common table.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal person As Person)
        MyBase.New(row, person)
        If Not person.IsInCommonTable Then
            directTable = _row.Table
        End If
    End Sub

    ''' <summary>
    ''' Creates a new blank PersonSettingsBySite.
    ''' </summary>
    Protected Friend Sub New(ByVal person As Person, ByVal site As Site, ByVal table As DataTable)
        ' The DAL creates the new row with the site's ID. The site is then cached directly, so the
        ' principal lookup is skipped on first read.
        MyBase.New(Valvivio.DAL.JoinPersonSettingsBySite.Create(person, site.ID, table), person)
        _site = site
        Me.directTable = table
    End Sub
#End Region

#Region " Friend Methods "
    Public Overloads Sub Save(ByVal transaction As DbTransaction)
        ' Proceeds for visitors, or for principals holding neither visitor-only role. A
        ' visitor-only principal can therefore save only visitor records.
        If (Me.Person.Type.IsVisitor) OrElse (Not System.Threading.Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") AndAlso Not System.Threading.Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly")) Then

            'If add or edit mode then we save same block statements
            If System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") OrElse (System.Threading.Thread.CurrentPrincipal.IsInRole("Add-People") AndAlso Me.Person.IsNew) Then
                If _row.RowState <> DataRowState.Unchanged Then
                    Dim xActType As SystemTransactionType
                    Select Case _row.RowState
                        ' Added and Detached rows count as additions. Under enhanced logging, the
                        ' current IntrusionUser is logged even if it was never set, so the audit
                        ' shows the starting value.
                        Case DataRowState.Added, DataRowState.Detached
                            xActType = SystemTransactionType.Added
                            If ApplicationSettings.LoggingLevel = Enums.LoggingLevel.Enhanced Then
                                If Not _propertyHistory.HasPropertyHistory("IntrusionUser") Then
                                    _propertyHistory.Add("IntrusionUser", Me.IntrusionUser, Me)
                                End If
                            End If
                            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(xActType, New List(Of Object)({Me.Person, Me.Site}), _propertyHistory, Me.Site, String.Format("{0} added to site {1}", Me.Person, Me.Site))
                        Case Else
                            xActType = SystemTransactionType.Updated
                            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(xActType, New List(Of Object)({Me.Person, Me.Site}), _propertyHistory, Me.Site, String.Format("{0} updated in site {1}", Me.Person, Me.Site))
                    End Select
                    ' Only one audit is written. A pending removal takes precedence over the
                    ' add/update audit built just above. The row itself is saved either way.
                    If _deletedSystemTransaction Is Nothing Then
                        _savedSystemTransaction.Save(transaction)
                    ElseIf _deletedSystemTransaction IsNot Nothing Then
                        _deletedSystemTransaction.Save(transaction)
                    End If
                    DAL.JoinPersonSettingsBySite.Save(_row, transaction)
                End If
            End If

            ' Field values need a separate role and are skipped after Delete, which has already
            ' cleared them.
            If System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues") Then
                If _deletedSystemTransaction Is Nothing Then
                    If _siteFields IsNot Nothing Then
                        _siteFields.Save(transaction)
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs after a successful save. Detached rows are left alone. History and both pending audits
    ''' are discarded so the next Save builds fresh ones.
    ''' </summary>
    Friend Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then
            _row.AcceptChanges()
        End If
        If _siteFields IsNot Nothing Then
            _siteFields.AcceptChanges()
        End If
        _propertyHistory.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction.Dispose()
            _deletedSystemTransaction = Nothing
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction.Dispose()
            _savedSystemTransaction = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Only changed rows are rolled back. Rolling back an Added row detaches it, so no property
    ''' events are raised for a row that no longer has values.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If Not (_row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Unchanged) Then
            _row.RejectChanges()
            If _row.RowState <> DataRowState.Detached Then
                RaisePropertyChangedEvents()
            End If
        End If
        If _siteFields IsNot Nothing Then
            _siteFields.RejectChanges()
        End If
        _propertyHistory.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction.Dispose()
            _deletedSystemTransaction = Nothing
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction.Dispose()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Site fields are refreshed first; local edits are then dropped unless keepChanges is True.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        If _siteFields IsNot Nothing Then
            _siteFields.Refresh(keepChanges)
        End If
        If Not keepChanges Then
            RejectChanges()
        End If
    End Sub

    ''' <summary>
    ''' Notifies listeners only when this row's original version is newer than the highest version
    ''' seen at the last check.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal previousMaxRowVersion As Long)
        If Me.OriginalRowVersion > previousMaxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Clears the cached number and announces the change, so bound readers fetch it again from the
    ''' row.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        _intrusionUser = 0
        OnPropertyChanged(IntrusionUserEventArgs)
    End Sub

    ''' <summary>
    ''' The removal audit is built at most once, however often Delete is called. Its message uses
    ''' Person and Site before the row is handed to the DAL for deletion.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object)({Me.Person, Me.Site}), Nothing, Me.Site, String.Format("{0} removed from site {1}", Me.Person, Me.Site))
        End If

        If _siteFields IsNot Nothing Then
            _siteFields.Clear()
        End If

        DAL.JoinPersonSettingsBySite.Delete(_row)
    End Sub

    ''' <summary>
    ''' Takes the row out of its table; a row that is already detached has no table and is skipped.
    ''' </summary>
    Friend Sub RemoveDeletedRow()
        If _row.RowState <> DataRowState.Detached Then
            _row.Table.Rows.Remove(_row)
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the site is visible, the credential has settings for a site with the same ID,
    ''' and the database is flagged as reachable. It sends an update ("U") credential package in its
    ''' own connection and transaction.
    ''' </summary>
    Public Sub PersonSync(ByVal Cred As Credential)
        If Me.Site IsNot Nothing AndAlso Cred.SettingsBySite.ToList().Find(Function(x) x.Site IsNot Nothing AndAlso Object.Equals(x.Site.ID, Me.Site.ID)) IsNot Nothing AndAlso DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using conn As DbConnection = DAL.Common.GetNewConnection()
                    conn.Open()
                    Using trans As DbTransaction = conn.BeginTransaction()
                        Try
                            DAL.ServerPackage.CredentialPackages(Cred, trans, "U")
                            trans.Commit()
                            Return
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
                            trans.Rollback()
                            Throw New Exception(Utils.GetResource("CouldNotCreateCommsPackage"), ex)
                        End Try
                    End Using
                End Using
            Catch sqlEx As System.Data.SqlClient.SqlException
                ' Only SQL errors from opening the connection or starting the transaction reach
                ' here. They are logged and mark the database unreachable, and nothing is
                ' rethrown.
                ErrorManagement.LogError(sqlEx.ToString())
                DAL.DbExtensions.DatabaseState.CanConnect = False
            End Try
        End If
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Passes the list's collection change on unchanged, keeping the original sender.
    ''' </summary>
    Private Sub ChildCollectionChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        RaiseEvent ChildCollectionChanged(sender, e)
    End Sub

    Private Sub ChildPropertyChangedHandler(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        'We don't want to bubble up the LastRefreshed property becouse it changes often enough to be annoying.
        If e.PropertyName <> "LastRefreshed" Then
            RaiseEvent ChildPropertyChanged(sender, e)
        End If
    End Sub

#End Region

#Region " INotifyPropertyChanged "

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The raise is wrapped in a lambda and handed to MTDispatchHelper.BeginInvoke instead of being
    ''' raised directly.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

#End Region

    ''' <summary>
    ''' The base and every site field append to the same list. The result is True only when the list
    ''' is empty, so errors already in the list make it False. For example, one earlier error means
    ''' False even if all checks here pass.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)

        If _siteFields IsNot Nothing Then
            For Each ss As PersonOptionalField In _siteFields
                ss.Validate(validationErrors)
            Next
        End If

        Return validationErrors.Count = 0

    End Function

#Region " IEquatable Implementation "

    ''' <summary>
    ''' Two settings are equal when their sites are equal. A missing site makes them unequal, even
    ''' when compared with itself.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As PersonSettingsBySite) As Boolean Implements IEquatable(Of PersonSettingsBySite).Equals
        If Me.Site Is Nothing OrElse other Is Nothing OrElse other.Site Is Nothing Then Return False
        Return Me.Site.Equals(other.Site)
    End Function

    Public Overloads Function Equals(ByVal other As Site) As Boolean Implements IEquatable(Of Site).Equals
        If Me.Site Is Nothing OrElse other Is Nothing Then Return False
        Return _site.Equals(other)
    End Function

    ''' <summary>
    ''' Hashes the Site_ID, reading the original version for deleted rows because their current
    ''' values are unreadable.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return If(_row.RowState = DataRowState.Deleted, _row("Site_ID", DataRowVersion.Original), _row("Site_ID")).GetHashCode()
    End Function

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Handlers are detached before the list is disposed, so a disposed list cannot keep this
    ''' object reachable through its events. Pending audits are disposed whether or not disposing is
    ''' True.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects).
                If _siteFields IsNot Nothing Then
                    RemoveHandler _siteFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
                    RemoveHandler _siteFields.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
                    _siteFields.Dispose()
                    _siteFields = Nothing
                End If
                If directTable IsNot Nothing Then
                    directTable = Nothing
                End If
            End If

            ' set large fields to null.
            _site = Nothing
            _person = Nothing
            If _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.Dispose()
                _deletedSystemTransaction = Nothing
            End If
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.Dispose()
                _savedSystemTransaction = Nothing
            End If

        End If
        ' The base is disposed first, and only then is the object marked as disposed.
        MyBase.Dispose(disposing)
        disposedValue = True
    End Sub
#End Region

End Class
