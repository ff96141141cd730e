' Wraps one DataRow describing an optional field: a name, a value type limited to String, Double
' or Date, and a global flag. Every persistence call goes to either CommonOptionalField or
' SiteOptionalField, depending on that flag. Setters validate through data annotations, record the
' old value in the inherited property history, write the row and raise PropertyChanged. Save picks
' a created, deleted or updated transaction kind from the row state, stores the row, and then
' saves either the delete transaction prepared by Delete or a new one built from the history.
' AcceptChanges or RejectChanges then settles the row, clears the history and settles any pending
' transactions.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports System.Text

Imports Valvivio.DAL
Imports Valvivio.Enums

<DataContract()> Public Class OptionalField
    Inherits UniqueBase
    Implements IComparable(Of OptionalField)

    ''' <summary>
    ''' Shared across instances, so each notification reuses one args object per property.
    ''' </summary>
    Protected Shared ReadOnly IsGlobalEventArgs As New PropertyChangedEventArgs("IsGlobal")
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly ValueTypeEventArgs As New PropertyChangedEventArgs("ValueType")

    Private _valueType As Type
    ''' <summary>
    ''' Read from the row at construction and never set afterwards, so an instance stays bound to
    ''' one of the two stores for its whole life.
    ''' </summary>
    Private _isGlobal As Boolean

    Friend Delegate Sub OptionalFieldRejectedEventHandler(ByVal item As OptionalField)
    Friend Event OptionalFieldRejected As OptionalFieldRejectedEventHandler

    ''' <summary>
    ''' Prepared by the first Delete call and saved by Save; AcceptChanges or RejectChanges settles
    ''' it and sets it back to Nothing.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Built by Save from the property history; AcceptChanges or RejectChanges settles it and
    ''' clears it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

#Region " Properties "
    Private IsGlobalValidationContext As Object
    Public ReadOnly Property IsGlobal() As Boolean
        Get
            Return _isGlobal
        End Get
    End Property

    Private NameValidationContext As Object
    <DataMember(Name:="Name", Order:=0)>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthName")>
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredName")>
    Public Property Name() As String
        Get
            Return _row.Item("Name").ToString
        End Get
        Set(ByVal value As String)
            ' Throws before anything changes when the value is empty or longer than 50 characters,
            ' so a failed set leaves the history and the row untouched.
            Validator.ValidateProperty(value, NameValidationContext)

            ' The old value is recorded before the row is overwritten, because the getter reads
            ' straight from the row.
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row.Item("Name") = value
            Me.OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    Private ValueTypeValidationContext As Object
    Public Property ValueType() As Type
        Get
            ' The row holds the type's short name, so "DateTime" maps back to Date, which is
            ' System.DateTime.
            Select Case _row.Item("Type")
                Case "String" : _valueType = GetType(String)

                Case "Double" : _valueType = GetType(Double)

                Case "DateTime" : _valueType = GetType(Date)

            End Select

            Return _valueType
        End Get
        Set(ByVal value As Type)
            ' Nothing is treated as String rather than rejected.
            If value Is Nothing Then value = GetType(String)

            If Not (value Is GetType(String) _
             Or value Is GetType(Double) _
             Or value Is GetType(Date)) Then Throw New ArgumentException(Utils.GetResource("OptionalFieldTypeInvalid"))

            _propertyHistory.Add("ValueType", ValueType, Me, False, "", True, Nothing)
            ' value.Name yields "String", "Double" or "DateTime", which are exactly the strings
            ' the getter matches.
            _row.Item("Type") = value.Name
            Me.OnPropertyChanged(ValueTypeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Returns an error message for one property, or an empty string when it is valid; property
    ''' names not listed are passed to the base class.
    ''' </summary>
    Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim columnError As String = String.Empty

            Select Case propertyName
                Case "IsGlobal", "Name", "ValueType"
                    Dim items As New List(Of ValidationResult)
                    Dim context As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                    Try
                        ' TryValidateProperty collects failures instead of throwing; the current
                        ' value is read by late binding, and the messages are joined one per line.
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), context, items)
                    Catch ex As ArgumentException
                    End Try

                    If items.Count > 0 Then
                        Dim messages As New StringBuilder
                        For Each result As ValidationResult In items
                            messages.AppendLine(result.ErrorMessage)
                        Next
                        columnError = messages.ToString
                    End If

                    ' Annotation errors take precedence, and the extra checks below run only when
                    ' those passed.
                    If Not String.IsNullOrEmpty(columnError) Then Exit Select

                    Select Case propertyName
                        Case "ValueType"
                            If Not (ValueType Is GetType(String) _
                             Or ValueType Is GetType(Double) _
                             Or ValueType Is GetType(Date)) Then
                                Return Utils.GetResource("OptionalFieldTypeInvalid")
                            End If
                        Case "Name"
                            ' A name made only of spaces gets this separate message.
                            If String.IsNullOrEmpty(Name) Or String.IsNullOrWhiteSpace(Name) Then Return Utils.GetResource("ProvideOptionalFieldName")
                    End Select

                Case Else
                    columnError = MyBase.Item(propertyName)
            End Select

            Return columnError
        End Get
    End Property

    ''' <summary>
    ''' Any state other than Unchanged counts as modified, including Added, Deleted and Detached.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

#End Region 'Properties

    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Wraps an existing row and takes IsGlobal from it. The handlers for both stores' removal
    ''' events stay attached until Dispose removes them.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)

        Me.IsGlobalValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsGlobal"}
        Me.NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
        Me.ValueTypeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ValueType"}

        _isGlobal = _row.Item("IsGlobal")

        AddHandler CommonOptionalField.ModifiedOptionalFieldRemoved, AddressOf ModifiedRowDeleted
        AddHandler SiteOptionalField.ModifiedSiteOptionalFieldRemoved, AddressOf ModifiedRowDeleted
    End Sub
    ''' <summary>
    ''' Takes a fresh row from the store chosen by isGlobal. The Name setter runs validation and
    ''' records history, so an invalid name throws here, while the default type "String" is written
    ''' directly and left out of the history.
    ''' </summary>
    Protected Friend Sub New(ByVal name As String, ByVal isGlobal As Boolean)
        MyBase.New(If(isGlobal, _
         CommonOptionalField.Create(), _
         SiteOptionalField.Create()))

        Me.IsGlobalValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsGlobal"}
        Me.NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
        Me.ValueTypeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ValueType"}

        _valueType = GetType(String)
        Me.Name = name
        _row.Item("Type") = _valueType.Name
        _row.Item("IsGlobal") = isGlobal
        _isGlobal = isGlobal
        AddHandler CommonOptionalField.ModifiedOptionalFieldRemoved, AddressOf ModifiedRowDeleted
        AddHandler SiteOptionalField.ModifiedSiteOptionalFieldRemoved, AddressOf ModifiedRowDeleted
    End Sub

    ''' <summary>
    ''' Settles the row in its own store first, then clears the history and accepts both pending
    ''' transactions, dropping them so the next edit cycle starts empty.
    ''' </summary>
    Friend Sub AcceptChanges()
        If _isGlobal Then
            CommonOptionalField.AcceptChanges(_row)
        Else
            SiteOptionalField.AcceptChanges(_row)
        End If

        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub
    ''' <summary>
    ''' After the base work, adds the row to the store chosen by IsGlobal; Save calls this for every
    ''' row state except Deleted.
    ''' </summary>
    Friend Overrides Sub PreSave()
        MyBase.PreSave()

        If IsGlobal Then
            CommonOptionalField.Add(_row)
        Else
            SiteOptionalField.Add(_row)
        End If
    End Sub
    Friend Sub Save(ByVal transaction As DbTransaction)
        Dim transactionType As SystemTransactionType = Nothing

        ' Detached means the row was never added to a table, as with a field built by the second
        ' constructor, so it is recorded as Created.
        If _row.RowState = DataRowState.Detached Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If

        ' A deleted row already sits in its table and must not be added again.
        If _row.RowState <> DataRowState.Deleted Then PreSave()

        If IsGlobal Then
            CommonOptionalField.Save(_row, transaction)
        Else
            SiteOptionalField.Save(_row, transaction)
        End If

        ' A prepared delete transaction wins over the history. With neither a delete nor any
        ' history, no transaction is saved at all.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Nothing, "", "")
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub
    Protected Friend Overrides Sub Delete()
        ' Only the first call builds the transaction, so repeated deletes do not stack duplicates;
        ' it also carries the parent.
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, _
             New List(Of Object)(New Object() {Me}), Nothing, Me.Parent, String.Empty, String.Empty)
        End If

        If IsGlobal Then
            CommonOptionalField.Delete(_row)
        Else
            SiteOptionalField.Delete(_row)
        End If
    End Sub
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Try
            ' A larger original row version than maxRowVersion means the stored row changed after
            ' that point. A VersionNotFoundException from reading it is ignored, and no events are
            ' raised.
            If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then
                RaisePropertyChangedEvents()
            End If
        Catch ex As VersionNotFoundException
        End Try
    End Sub

    Public Overrides Sub RejectChanges()
        ' If the row is Detached after the base rejection, it was new, so OptionalFieldRejected
        ' lets the holder drop this item; otherwise the restored values are announced.
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()

            If _row.RowState = DataRowState.Detached Then
                RaiseEvent OptionalFieldRejected(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If

        ' History and transactions are cleared even when the row was already Unchanged.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub
    Public Function IsAssigned() As Boolean
        Return DAL.PersonOptionalFields.IsAssigned(ID)
    End Function

    Private Sub ModifiedRowDeleted(ByVal r As DataRow)
        ' When a store removes a modified row with this ID, the current row leaves its table and
        ' the row passed in replaces it.
        If Equals(r.Item("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = r
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Unsubscribes only on explicit disposal and only once, matching the two subscriptions
        ' made in each constructor.
        If disposing AndAlso Not disposedValue Then
            RemoveHandler CommonOptionalField.ModifiedOptionalFieldRemoved, AddressOf ModifiedRowDeleted
            RemoveHandler SiteOptionalField.ModifiedSiteOptionalFieldRemoved, AddressOf ModifiedRowDeleted
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' IsGlobal is not announced because it never changes after construction.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        Me.OnPropertyChanged(NameEventArgs)
        Me.OnPropertyChanged(ValueTypeEventArgs)
    End Sub
    Public Function CompareTo(ByVal other As OptionalField) As Integer Implements IComparable(Of OptionalField).CompareTo
        ' Orders by ID alone; a Nothing argument throws a NullReferenceException.
        Return Me.ID.CompareTo(other.ID)
    End Function
End Class
