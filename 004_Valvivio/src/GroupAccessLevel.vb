' Wraps a data row for a group access level owned by a Site, exposing its Group and TimeZone as
' objects. Both properties read their ID columns once, look the object up, and cache it. Setting
' TimeZone validates the value, records it in the property history, writes the row and raises a
' change event. RaisePropertyChangedEvents clears the cached time zone so it is looked up again.
' RejectChanges reverts the row and, once the row is detached, drops this object from the matching
' Site collection.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Text

''' <summary>
''' An abstract class that wraps a DataRow from the GroupAccessLevels table, providing
''' easy to use properties and additional features/functionality.
''' </summary>
<DataContract()> _
Public MustInherit Class GroupAccessLevel
  Inherits UniqueBase

#Region "Fields"
  Private _group As Group
  Private _timeZone As TimeZone

  ''' <summary>
  ''' Built once in the constructor with MemberName "TimeZone" and reused by every TimeZone set.
  ''' </summary>
  Private TimeZoneValidationContext As Object

#End Region

#Region "Properties"
  Public Overrides ReadOnly Property WasModified() As Boolean
    Get
      Return _row.RowState <> DataRowState.Unchanged
    End Get
  End Property

  <DataMember(Name:="Group")> _
  Public Property [Group]() As Group
    Get
      If _group Is Nothing Then
        ' A deleted row throws when its Default version is read, so its Original Group_ID is used
        ' instead. If no group matches, Nothing is cached and the lookup runs again on the next
        ' read.
        _group = DirectCast(Parent, Site).Groups.FirstOrDefault(Function(x) Equals(x.ID, _row("Group_ID", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))))
      End If

      Return _group
    End Get
    Protected Set(value As Group)
      _group = value
      ' Unlike TimeZone, this setter records no history and raises no event.
      _row("Group_ID") = value.ID
    End Set
  End Property

  <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredTimeZone")> _
  <DataMember(Name:="Schedule")> _
  Public Property TimeZone() As TimeZone
    Get
      If _timeZone Is Nothing Then
        _timeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Equals(x.ID, _row("TimeZone_ID")))
      End If

      Return _timeZone
    End Get
    Set(value As TimeZone)
      ' ValidateProperty throws on failure, so the history, cache and row stay unchanged; the
      ' Required attribute rejects Nothing.
      Validator.ValidateProperty(value, TimeZoneValidationContext)
      ' The old value is read through the getter, so it is resolved before the cache is replaced.
      _propertyHistory.Add("TimeZone", Me.TimeZone, Me, False, "", True, Nothing)
      _timeZone = value
      _row("TimeZone_ID") = value.ID
      OnPropertyChanged(TimeZoneEventArgs)
    End Set
  End Property
  Protected Shared ReadOnly TimeZoneEventArgs As New PropertyChangedEventArgs("TimeZone")
#End Region

#Region "Constructors"
  Protected Friend Sub New(row As DataRow, parent As Site)
    MyBase.New(row, parent)
    TimeZoneValidationContext = New ValidationContext(Me, Nothing, Nothing) With {
      .MemberName = "TimeZone"
    }
  End Sub
#End Region

#Region "Methods"
  Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
    ' Events fire only when the row's version is newer than the given maximum; for example, 12
    ' against 10 raises them and 10 against 10 does not.
    If OriginalRowVersion > maxRowVersion Then
      RaisePropertyChangedEvents()
    End If
  End Sub

  Default Public Overrides ReadOnly Property Item(propertyName As String) As String
    Get
      Dim result As String = String.Empty

      Select Case propertyName
        Case "TimeZone"
          Dim validationFailures As New List(Of ValidationResult)
          Dim context As New ValidationContext(Me, Nothing, Nothing) With {
              .MemberName = propertyName
          }
          Try
            ' Each failure message goes on its own line. An ArgumentException from validation is
            ' swallowed and leaves the result empty.
            Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), context, validationFailures)
            If validationFailures.Count > 0 Then
              Dim sb As New StringBuilder
              For Each failure In validationFailures
                sb.AppendLine(failure.ErrorMessage)
              Next
              result = sb.ToString
            End If
          Catch ex As ArgumentException

          End Try
        Case Else
          result = MyBase.Item(propertyName)
      End Select

      Return result
    End Get
  End Property

  ''' <summary>
  ''' Rejects any changes made to the row since they were last accepted.
  ''' </summary>
  Public Overrides Sub RejectChanges()
    If _row.RowState <> DataRowState.Unchanged Then
      MyBase.RejectChanges()
      ' Raised again after the revert so that bound listeners read the restored values.
      Me.RaisePropertyChangedEvents()
    End If

    'If the row has been detached then we need to remove it from the collection
    If _row.RowState = DataRowState.Detached Then
      ' Only these three subtypes are removed from their Site collections; any other subtype stays
      ' listed.
      If TypeOf Me Is DoorGroupAccessLevel Then
        TryCast(Parent, Site).DoorGroupAccessLevels.Remove(DirectCast(Me, DoorGroupAccessLevel))
      ElseIf TypeOf Me Is ElevatorGroupAccessLevel Then
        TryCast(Parent, Site).ElevatorGroupAccessLevels.Remove(DirectCast(Me, ElevatorGroupAccessLevel))
      ElseIf TypeOf Me Is EPlexGroupAccessLevel Then
        TryCast(Parent, Site).EPlexGroupAccessLevels.Remove(DirectCast(Me, EPlexGroupAccessLevel))
      End If
    End If
  End Sub

  Protected Overrides Sub RaisePropertyChangedEvents()
    ' Clearing the cache makes the next TimeZone read take the current TimeZone_ID; the cached
    ' Group is kept.
    _timeZone = Nothing

    MyBase.RaisePropertyChangedEvents()

    OnPropertyChanged(TimeZoneEventArgs)
  End Sub
#End Region
End Class
