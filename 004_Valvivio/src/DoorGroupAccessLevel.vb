Imports System.Data.Common
Imports System.IO
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports System.Runtime.Serialization

''' <summary>
''' Valvivio specific.  Used within Access Groups.
''' </summary>
<DataContract()> _
Public Class DoorGroupAccessLevel
    Inherits GroupAccessLevel
    Implements IEquatable(Of DoorGroupAccessLevel)

#Region "Private Properties"
    Private _reader As Reader
    Private _readerID As Guid
    Private _groupID As Guid
    Private _savedSystemTransaction As SystemTransaction = Nothing
#End Region

#Region "Public Properties"
    <DataMember(Name:="Reader")> _
    Public Overloads Property Reader() As Reader
        Get
            ' Resolved lazily. The reader is looked up among the site's ACU panels by the
            ' row's Reader_ID. If no ACU holds it, the panels are refreshed once and searched
            ' again. If it is still missing, an ArgumentException is thrown, so any caller,
            ' including SystemLogging, can fail here.
            If _reader Is Nothing Then
                ' 04/08/2016 - PR3913
                Dim qACUs = From panel In CType(Parent, Site).Panels Where TypeOf panel Is ACU Select CType(panel, ACU)
                ' If we dont find the ACU this will be because the panel hasn't been loaded.
                ' As this property is called when signing the Unsigned notes we can skip the group by and just force
                ' a refresh of the Panels 
                Dim qACU = qACUs.FirstOrDefault(Function(acu) acu.Readers.FirstOrDefault(Function(x) Equals(x.ID, _readerID)) IsNot Nothing)

                If qACU Is Nothing Then
                    ' Forces a reload of the site's panels. The query must then be rebuilt,
                    ' because the earlier one enumerated the collection as it stood before the
                    ' refresh.
                    CType(Parent, Site).Panels.Refresh(True, True)
                    qACUs = From panel In CType(Parent, Site).Panels Where TypeOf panel Is ACU Select CType(panel, ACU)
                    qACU = qACUs.FirstOrDefault(Function(acu) acu.Readers.FirstOrDefault(Function(x) Equals(x.ID, _readerID)) IsNot Nothing)
                End If

                If qACU IsNot Nothing Then
                    ' First cannot fail here, because qACU was only chosen when it held a
                    ' reader with this ID.
                    _reader = qACU.Readers.First(Function(x) Equals(x.ID, _readerID))
                Else
                    Throw New ArgumentException(Utils.GetResource("ReadersACUNotFound"))
                End If
            End If
            Return _reader
        End Get
        Private Set(value As Reader)
            _reader = value
            ' Keeps the row's Reader_ID in step with the object, so Save writes the reader
            ' that was set.
            _row("Reader_ID") = value.ID
        End Set
    End Property

    Friend ReadOnly Property ReaderID() As Guid
        Get
            Return _row.Field(Of Guid)("Reader_ID")
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Must be public so that the Object assembly can access this assembly. Only the Core should call this.
    ''' </summary>
    Protected Friend Sub New(row As DataRow, parent As Site)
        MyBase.New(row, parent)
        ' Reader and group IDs are cached from the row. Equals and GetHashCode then use these
        ' fields and never read the row, whose current values cannot be read once it is
        ' deleted.
        _readerID = CType(_row("Reader_ID"), Guid)
        _groupID = CType(_row("Group_ID"), Guid)
    End Sub

    ''' <summary>
    ''' Must be public so that the Object assembly can access this assembly. Only the Core should call this.
    ''' </summary>
    Protected Friend Sub New(reader As Reader, group As Group, parent As Site)
        MyBase.New(DAL.DoorGroupAccessLevel.Create(), parent)
        Me.Reader = reader
        Me.Group = group
        Me.TimeZone = parent.DefaultTimeZone
        _readerID = reader.ID
        _groupID = group.ID
        _row("Site_ID") = parent.ID
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Overriding this function so that the DB is not updated right away.  Do not call this method, 
    ''' instead call DoorGroupAccessLevelCollection.Remove
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        DAL.DoorGroupAccessLevel.Delete(_row)
    End Sub


    ''' <summary>
    ''' Do not call this method.  Called by DoorGroupAccessLevelCollection.Save
    ''' </summary>
    ''' <param name="rowsToDelete">deleted row will be stored into rowsToDelete</param>
    ''' <remarks>rowsToDelete is a reference/pointer. Operating on it will delete whatever you pass in</remarks>
    Friend Overloads Sub Delete(rowsToDelete As List(Of DataRow))
        ' The row is marked deleted before it is handed to the caller's list, so the list only
        ' ever receives rows already flagged for deletion.
        Delete()
        rowsToDelete.Add(_row)
    End Sub

    ''' <summary>
    ''' Saves the changes made to this object to the DB
    ''' </summary>
    Friend Overloads Sub Save(transaction As DbTransaction)
        DAL.DoorGroupAccessLevel.Save({_row}, transaction)
    End Sub

    ''' <summary>
    ''' Creates and saves the system transaction for this object.
    ''' </summary>
    Friend Overloads Sub SystemLogging(transaction As DbTransaction)
        Dim eSystemTransType As New Enums.SystemTransactionType
        ' A detached row is logged as Created and a deleted row as Deleted. Every other state
        ' is logged as Updated.
        If _row.RowState = DataRowState.Detached Then
            eSystemTransType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            eSystemTransType = SystemTransactionType.Deleted
        Else
            eSystemTransType = SystemTransactionType.Updated
        End If
        ' 12/09/2013 - Saving the transactions on DeleteChanges it was throwing exceptions.
        ' 02/09/2013 - Remove the transactions that have no changes carried out. 
        ' We need to do this here as the parent calls this method without any
        ' knowledge if the child has any changes
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(eSystemTransType, New List(Of Object)({Me}), _propertyHistory, CType(Parent, Site), "", Group.Name & " - " & Reader.Name)
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

#Region "AcceptChanges - RejectChanges"
    ''' <summary>
    ''' Accepts the changes on the parent and child objects
    ''' </summary>
    Friend Overloads Sub SystemLoggingAccept()
        ' History is cleared whether or not a transaction was saved. The saved transaction
        ' follows the same accept or reject outcome as the database changes.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rejects the changes on the parent and child objects
    ''' </summary>
    Friend Overloads Sub SystemLoggingReject()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub
#End Region

#End Region

#Region "Overriden Methods and Operators"
    Public Overloads Function Equals(other As DoorGroupAccessLevel) As Boolean Implements IEquatable(Of DoorGroupAccessLevel).Equals
        If other Is Nothing Then Return False
        ' Two links are equal when both the reader and the group match. Time zone and other
        ' fields are ignored.
        If Not Object.Equals(_readerID, other._readerID) OrElse
                    Not Object.Equals(_groupID, other._groupID) Then Return False
        Return True
    End Function

    Public Overrides Overloads Function Equals(other As Base) As Boolean
        If Not TypeOf other Is DoorGroupAccessLevel Then Return False
        Return Equals(CType(other, DoorGroupAccessLevel))
    End Function

    ' in case caller wasnt in the know and tries to call a Equals not meant for Doors
    Public Overrides Overloads Function Equals(other As Guid) As Boolean
        ' A link is identified by two IDs, so a single Guid never matches it.
        Return False
    End Function

    Public Overrides Overloads Function Equals(other As Object) As Boolean
        If Not TypeOf other Is DoorGroupAccessLevel Then Return False
        Return Equals(CType(other, DoorGroupAccessLevel))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Uses the cached IDs, so the hash stays the same once the row is deleted.
        Return _readerID.GetHashCode Xor _groupID.GetHashCode()
    End Function

    Public Shared Operator =(base1 As DoorGroupAccessLevel, base2 As DoorGroupAccessLevel) As Boolean
        ' The left operand must not be Nothing, because Equals is called on it.
        Return base1.Equals(other:=base2)
    End Operator

    Public Shared Operator <>(base1 As DoorGroupAccessLevel, base2 As DoorGroupAccessLevel) As Boolean
        Return Not base1.Equals(other:=base2)
    End Operator
#End Region

End Class
