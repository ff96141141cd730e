' Wraps a single DataRow as a person type with three editable values: IsVisitor, EPlexPersonType
' and Name. Each setter validates the value against its data-annotation attributes, records the
' old value in the property history, writes the row and raises a change notification. Saving runs
' in this order: PreSave queues the row, SystemLogging writes an audit transaction inside the
' database transaction, and then SystemLoggingAccept or SystemLoggingReject settles that audit
' transaction. Both constructors subscribe to the DAL's ModifiedPersonTypeRemoved event so a
' replacement row with the same ID can be swapped in, and Dispose removes that subscription. The
' employee and visitor IDs show localized names and cannot be renamed.
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations
<DataContract()> _
Public Class PersonType
    Inherits UniqueBase
    Implements IComparable

#Region "Fields"

    ''' <summary>
    ''' Raised by RejectChanges only when rejecting leaves the row Detached, meaning the entity was
    ''' never stored, so listeners can drop it.
    ''' </summary>
    Friend Event PersonTypeRejected(ByVal item As PersonType)

    ''' <summary>
    ''' Audit transaction from the last SystemLogging call, kept until accept or reject so a
    ''' repeated SystemLogging call can roll it back first.
    ''' </summary>
    Dim _savedSystemTransaction As SystemTransaction = Nothing
    Dim _deletedSystemTransaction As SystemTransaction = Nothing 'Need to save delete transaction so it isn't replaced by following transactions.
    'This stops EVENT LOGS SHOWING OTHER CHANGES UNDER THE DELETED TRANSACTION

#End Region

#Region "Properties"

    Protected Shared ReadOnly IsVisitorEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsVisitor")
    <Required(ErrorMessageResourceName:="RequiredIsVisitor", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property IsVisitor() As Boolean
        Get
            Return _row.Item("IsVisitor")
        End Get
        Set(ByVal value As Boolean)
            ' Validation runs first, so an invalid value throws before the history or the row is
            ' touched; the history then captures the old value through the getter before it is
            ' overwritten.
            Validator.ValidateProperty(value, IsVisitorValidationContext)
            _propertyHistory.Add("IsVisitor", IsVisitor, Me)
            _row.Item("IsVisitor") = value
            OnPropertyChanged(IsVisitorEventArgs)
        End Set
    End Property
    Private IsVisitorValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsVisitor"}

    Protected Shared ReadOnly EPlexPersonTypeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("EPlexPersonType")
    Public Property EPlexPersonType() As Enums.EPlexPersonTypes
        Get
            Return _row.Item("EPlexPersonType")
        End Get
        Set(ByVal value As Enums.EPlexPersonTypes)
            Validator.ValidateProperty(value, EPlexPersonTypeValidationContext)
            _propertyHistory.Add("EPlexPersonType", EPlexPersonType, Me)
            _row.Item("EPlexPersonType") = value
            ' Set on every assignment, even when the value is unchanged; only RejectChanges and
            ' AcceptChanges clear it.
            _ePlexTypeChanged = True
            OnPropertyChanged(EPlexPersonTypeEventArgs)
        End Set
    End Property
    Private EPlexPersonTypeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EPlexPersonType"}

    Dim _ePlexTypeChanged As Boolean
    Public ReadOnly Property EPlexTypeChanged() As Boolean
        Get
            Return _ePlexTypeChanged
        End Get
    End Property

    Protected Shared ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
     StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
     System.Runtime.Serialization.DataMember(Name:="Name")> _
    Public Property Name() As String
        Get
            ' The two fixed IDs ignore the stored Name and return resource text; a DBNull Name
            ' returns an empty string.
            If ID = DAL.PersonType.EmployeeID Then Return GetResource("Employee")
            If ID = DAL.PersonType.VisitorID Then Return GetResource("Visitor")

            If Not IsDBNull(_row.Item("Name")) Then Return _row.Item("Name") Else Return String.Empty
        End Get
        Set(ByVal value As String)
            ' The guard runs before validation, so renaming a fixed type throws even when the new
            ' name is valid.
            If ID = DAL.PersonType.EmployeeID OrElse ID = DAL.PersonType.VisitorID Then Throw New ArgumentException("This person type cannot be edited")
            Validator.ValidateProperty(value, NameValidationContext)
            _propertyHistory.Add("Name", Name, Me)
            _row.Item("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' VB runs field initializers after MyBase.New but before the rest of the constructor, so this
    ''' context already exists when the second constructor assigns Name.
    ''' </summary>
    Private NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}

#End Region

#Region "Read-only Properties"

    ''' <summary>
    ''' Returns the validation messages for the three own properties, one per line, or an empty
    ''' string when they are valid; any other name is passed to the base indexer.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = String.Empty
            Select Case propertyName
                Case "IsVisitor", "Name", "EPlexPersonType"
                    Dim results As New List(Of ValidationResult)
                    Dim vc As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                    Try
                        ' The value is read through CallByName, so the getter's logic, such as the
                        ' fixed-ID names, is what gets validated.
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), vc, results)
                    Catch ex As ArgumentException
                        'Just eat this exception - happens when member name doesn't exist - INTERNAL ONLY
                    End Try
                    If results.Count > 0 Then
                        Dim sb As New Text.StringBuilder
                        For Each validationItem As ValidationResult In results
                            sb.AppendLine(validationItem.ErrorMessage)
                        Next
                        result = sb.ToString
                    End If

                Case Else
                    result = MyBase.Item(propertyName)
            End Select

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Any state other than Unchanged counts, including Added, Deleted and Detached.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)

        AddHandler DAL.PersonType.ModifiedPersonTypeRemoved, AddressOf ModifiedRowDeleted
    End Sub

    ''' <summary>
    ''' The default name uses PersonTypes.Count minus one; with 5 entries it ends in "# 4". Name
    ''' goes through its setter and is recorded in the history, while the other two columns are
    ''' written straight to the row.
    ''' </summary>
    Protected Friend Sub New(Optional ByVal isVisitor As Boolean = False)
        MyBase.New(DAL.PersonType.Create)
        Name = String.Format("{0} # {1}", GetResource("PersonType"), ApplicationSettings.PersonTypes.Count - 1)
        _row.Item("IsVisitor") = isVisitor
        _row.Item("EPlexPersonType") = Enums.EPlexPersonTypes.NotUsed

        AddHandler DAL.PersonType.ModifiedPersonTypeRemoved, AddressOf ModifiedRowDeleted
    End Sub

#End Region

#Region "IsAssigned Method"

    ''' <summary>
    ''' Adds the row to rowsToSave only if it has changes and is not already listed, so one shared
    ''' list can be passed for many entities.
    ''' </summary>
    Friend Overloads Sub PreSave(ByVal rowsToSave As List(Of DataRow))
        MyBase.PreSave()
        DAL.PersonType.Add(_row)

        If _row.RowState <> DataRowState.Unchanged Then
            If Not rowsToSave.Contains(_row) Then rowsToSave.Add(_row)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.PersonType.Delete(_row)
    End Sub

    ''' <summary>
    ''' Does nothing to the row when it has no changes. After the base reject, a Detached row was
    ''' new and is announced as rejected; otherwise the bindings are refreshed. The EPlex flag is
    ''' cleared in both cases.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()

            If _row.RowState = DataRowState.Detached Then
                RaiseEvent PersonTypeRejected(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If
        _ePlexTypeChanged = False
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Try
            ' Only existing rows whose original version is newer than maxRowVersion refresh their
            ' bindings.
            If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
        Catch ex As VersionNotFoundException
            'ignore because this occurs when a deleted record with changes is re-downloaded when changes are rejected
        End Try
    End Sub

    Public Overloads Function IsAssigned() As Boolean
        Return DAL.PersonType.IsAssigned(ID)
    End Function

#End Region

#Region "Comparison Functions"

    Public Overrides Function ToString() As String
        If String.IsNullOrEmpty(Name) Then
            Return MyBase.ToString
        Else
            Return Name
        End If
    End Function

    ''' <summary>
    ''' Nothing sorts before every instance because the method returns 1 for it. Instances are
    ''' ordered by String.CompareTo on Name, and any other type throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If obj Is Nothing Then Return 1

        Dim other As PersonType = TryCast(obj, PersonType)
        If Not other Is Nothing Then
            Return Name.CompareTo(other.Name)
        Else
            Throw New ArgumentException("Object is not a PersonType")
        End If
    End Function

#End Region

    Friend Sub SystemLogging(ByVal transaction As Common.DbTransaction)
        ' Maps the row state to a transaction type: Detached becomes Created, Deleted becomes
        ' Deleted, and everything else, including Added, becomes Updated.
        Dim transactionType As New Enums.SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            transactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = Enums.SystemTransactionType.Deleted
        Else
            transactionType = Enums.SystemTransactionType.Updated
        End If

        ' Rolls back the audit record from an earlier call so that a retried save does not leave
        ' two.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        ' A new audit record is made only when history exists and no delete transaction is
        ' pending; a pending delete transaction is saved instead.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Nothing)
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then 'Need to save delete transaction so it isn't replaced by following transactions.
            'This stops EVENT LOGS SHOWING OTHER CHANGES UNDER THE DELETED TRANSACTION
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Called after a commit: clears the history, accepts pending audit records and resets both
    ''' fields so the next save starts fresh.
    ''' </summary>
    Friend Sub SystemLoggingAccept()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges() : _savedSystemTransaction = Nothing
        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.AcceptChanges() : _deletedSystemTransaction = Nothing
    End Sub

    ''' <summary>
    ''' Counterpart of SystemLoggingAccept for a failed save: clears the history and rolls back any
    ''' pending audit records.
    ''' </summary>
    Friend Sub SystemLoggingReject()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges() : _savedSystemTransaction = Nothing
        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.RejectChanges() : _deletedSystemTransaction = Nothing
    End Sub


    ''' <summary>
    ''' Clears only the EPlex flag and leaves the row and the history untouched.
    ''' </summary>
    Friend Sub AcceptChanges()
        _ePlexTypeChanged = False
    End Sub

    ''' <summary>
    ''' When the incoming row carries this entity's ID, the current row is removed from its table
    ''' and the entity adopts the incoming row.
    ''' </summary>
    Private Sub ModifiedRowDeleted(ByVal r As DataRow)
        'Remove this entity from table.
        'then reassign row to new row
        If Object.Equals(r.Item("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = r
        End If

    End Sub

    ''' <summary>
    ''' Adds notifications for the three own properties after the base notifications.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(IsVisitorEventArgs)
        OnPropertyChanged(EPlexPersonTypeEventArgs)
    End Sub

#Region "IDisposable Support"
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' The DAL event holds a delegate to this entity, so it stays referenced until it
                ' is unsubscribed; this happens only on an explicit Dispose, not on the finalizer
                ' path.
                RemoveHandler DAL.PersonType.ModifiedPersonTypeRemoved, AddressOf ModifiedRowDeleted
            End If
        End If
        MyBase.Dispose(disposing)
        Me.disposedValue = True
    End Sub
#End Region

End Class
