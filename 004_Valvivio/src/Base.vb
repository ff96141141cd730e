Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Base of the business objects kept in one DataRow of a shared table: the row, its parent, the
''' changes recorded for the system log, validation through the DataAnnotations attributes of the
''' properties, and acceptance or rejection of the row's pending changes. Two objects are equal
''' when they wrap the same row.
''' </summary>
Public MustInherit Class Base
    Implements IDisposable, IDataErrorInfo

#Region "Fields"

    Protected Friend _row As DataRow
    Protected Friend _propertyHistory As New PropertyHistoryList
    Protected Friend _validationErrors As New List(Of ValvivioValidationError)
    Protected disposedValue As Boolean

    Private _parent As Object
    Private _lastID As Guid
    Private _isRefreshing As Boolean

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow)
        _row = row
    End Sub

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Object)
        _row = row
        _parent = parent
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The row's ID; a deleted row gives the ID it was loaded with, and a row whose delete was
    ''' accepted (it has left its table with no values) the ID last read. A row of a table without
    ''' an ID column (an access level, an alarm watch) has none: Guid.Empty.
    ''' </summary>
    Public ReadOnly Property ID() As Guid
        Get
            If Not _row.Table.Columns.Contains("ID") Then Return Guid.Empty
            If _row.RowState = DataRowState.Detached AndAlso Not _row.HasVersion(DataRowVersion.Proposed) Then Return _lastID
            _lastID = CType(_row("ID", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)), Guid)
            Return _lastID
        End Get
    End Property

    ''' <summary>
    ''' The object this one belongs to, such as the site of a panel.
    ''' </summary>
    Public Property Parent() As Object
        Get
            Return _parent
        End Get
        Protected Friend Set(ByVal value As Object)
            _parent = value
        End Set
    End Property

    ''' <summary>
    ''' True until the row has been saved: it is not in its table yet, or only added to it.
    ''' </summary>
    Public Overridable ReadOnly Property IsNew() As Boolean
        Get
            Return _row.RowState = DataRowState.Detached OrElse _row.RowState = DataRowState.Added
        End Get
    End Property

    ''' <summary>
    ''' Set while the object reloads from the database, so that the change events raised meanwhile
    ''' are not taken for edits.
    ''' </summary>
    Friend Property IsRefreshing() As Boolean
        Get
            Return _isRefreshing
        End Get
        Set(ByVal value As Boolean)
            _isRefreshing = value
        End Set
    End Property

    ''' <summary>
    ''' The RowVersion the row had when loaded, as a number; 0 for a row not loaded from the
    ''' database.
    ''' </summary>
    Public ReadOnly Property OriginalRowVersion() As Long
        Get
            Return DAL.Common.RowVersionToLong(_row)
        End Get
    End Property

    Public Overridable ReadOnly Property WasModified() As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

#End Region

#Region "Validation"

    ''' <summary>
    ''' Adds a ValvivioValidationError for each required property that has no value, and returns
    ''' True when the list holds no error. The property setters check their other rules as values
    ''' are set; a value a getter reports for an unused field (a network panel's baud rate of -1)
    ''' is not checked again here.
    ''' </summary>
    Public Overridable Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)

        Dim results As New List(Of ValidationResult)
        Validator.TryValidateObject(Me, New ValidationContext(Me, Nothing, Nothing), results, False)

        For Each result As ValidationResult In results
            validationErrors.Add(New ValvivioValidationError(Me, result.MemberNames.ToArray(), result.ErrorMessage))
        Next

        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' The messages of the failed validation rules of one property, one per line, or an empty
    ''' string when it is valid or has no such property.
    ''' </summary>
    Default Public Overridable ReadOnly Property Item(ByVal propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            Dim itemProperty As PropertyDescriptor = TypeDescriptor.GetProperties(Me)(propertyName)
            If itemProperty Is Nothing Then Return String.Empty

            Dim results As New List(Of ValidationResult)
            Validator.TryValidateProperty(itemProperty.GetValue(Me), New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}, results)

            Dim messages As New Text.StringBuilder
            For Each result As ValidationResult In results
                messages.AppendLine(result.ErrorMessage)
            Next
            Return messages.ToString
        End Get
    End Property

    ''' <summary>
    ''' The messages of all failed validation rules, one per line.
    ''' </summary>
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Dim errors As New List(Of ValvivioValidationError)
            Validate(errors)
            Return String.Join(Environment.NewLine, errors.Select(Function(e) e.ErrorMessage))
        End Get
    End Property

#End Region

#Region "Saving"

    ''' <summary>
    ''' Prepares the row for saving: a new row without an ID gets one, and a new or changed row is
    ''' stamped with the time (UTC) and the user of the change where the table has those columns.
    ''' </summary>
    Friend Overridable Sub PreSave()
        Dim columns As DataColumnCollection = _row.Table.Columns

        If IsNew AndAlso columns.Contains("ID") AndAlso columns("ID").DataType Is GetType(Guid) AndAlso IsDBNull(_row("ID")) Then
            _row("ID") = Guid.NewGuid
        End If

        If _row.RowState = DataRowState.Deleted OrElse (_row.RowState = DataRowState.Unchanged AndAlso _propertyHistory.Count = 0) Then Return

        If columns.Contains("LastUpdate") Then _row("LastUpdate") = DateTime.UtcNow
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If columns.Contains("LastUpdateBy") AndAlso principal IsNot Nothing Then _row("LastUpdateBy") = principal.ID
    End Sub

    ''' <summary>
    ''' Marks the row deleted; it leaves the database when saved.
    ''' </summary>
    Protected Friend Overridable Sub Delete()
        DAL.Common.DeleteRow(_row)
    End Sub

    ''' <summary>
    ''' Called after the save has committed: the row's changes become its loaded values and the
    ''' recorded changes are dropped.
    ''' </summary>
    Friend Overridable Sub AcceptChanges()
        DAL.Common.AcceptChanges(_row)
        _propertyHistory.Clear()
    End Sub

    ''' <summary>
    ''' Drops the pending changes: the row returns to its loaded values (a new row leaves its
    ''' table) and the recorded changes are dropped.
    ''' </summary>
    Public Overridable Sub RejectChanges()
        DAL.Common.RejectChanges(_row)
        _propertyHistory.Clear()
    End Sub

#End Region

#Region "Change Notification"

    ''' <summary>
    ''' Called when the row was reloaded with values newer than maxRowVersion.
    ''' </summary>
    Protected Friend Overridable Sub CheckForChanges(ByVal maxRowVersion As Long)
        If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Announces that the object's properties may have changed. Base has no change event of its
    ''' own; the classes that raise one override this to raise it for their properties.
    ''' </summary>
    Protected Overridable Sub RaisePropertyChangedEvents()
    End Sub

#End Region

#Region "Equality"

    Public Overridable Overloads Function Equals(ByVal other As Base) As Boolean
        Return other IsNot Nothing AndAlso _row Is other._row
    End Function

    Public Overridable Overloads Function Equals(ByVal other As Guid) As Boolean
        Return ID.Equals(other)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf obj Is Base Then Return Equals(DirectCast(obj, Base))
        If TypeOf obj Is Guid Then Return Equals(DirectCast(obj, Guid))
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return _row.GetHashCode
    End Function

    Public Shared Operator =(ByVal base1 As Base, ByVal base2 As Base) As Boolean
        If base1 Is Nothing Then Return base2 Is Nothing
        Return base1.Equals(base2)
    End Operator

    Public Shared Operator <>(ByVal base1 As Base, ByVal base2 As Base) As Boolean
        Return Not base1 = base2
    End Operator

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Lets go of the recorded changes, which hold references to the objects they belong to. A
    ''' list shared with other objects is left to them.
    ''' </summary>
    Protected Sub ReleasePropertyHistory()
        _propertyHistory = New PropertyHistoryList
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ReleasePropertyHistory()
                _validationErrors = Nothing
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
