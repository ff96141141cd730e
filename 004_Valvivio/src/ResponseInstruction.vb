Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' What the operator is told to do about the events of a setting, and where.
''' </summary>
Public Class ResponseInstruction
    Inherits UniqueBase

    Protected Shared ReadOnly InstructionsEventArgs As New PropertyChangedEventArgs("Instructions")
    Protected Shared ReadOnly LocationEventArgs As New PropertyChangedEventArgs("Location")
    Protected Shared ReadOnly MapEventArgs As New PropertyChangedEventArgs("Map")

    ''' <summary>
    ''' Raised when the instruction is edited.
    ''' </summary>
    Friend Event ItemChanged(ByVal sender As Object)

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
    End Sub

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.ResponseInstruction.Create(parentTransactionSettings.ID), parentTransactionSettings)
    End Sub

    Public Property Instructions() As String
        Get
            Return If(IsDBNull(_row("Instruction")), Nothing, _row("Instruction").ToString)
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("Instructions", Instructions, Me, False, "", True, Nothing)
            _row("Instruction") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(InstructionsEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' The same text as Instructions, under the name the response reports read.
    ''' </summary>
    Public ReadOnly Property Instruction() As String
        Get
            Return Instructions
        End Get
    End Property

    <StringLength(255, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthLocation")>
    Public Property Location() As String
        Get
            Return If(IsDBNull(_row("Location")), Nothing, _row("Location").ToString)
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("Location", Location, Me, False, "", True, Nothing)
            _row("Location") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(LocationEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' The map of the setting's site shown with the instruction; Nothing when none is chosen.
    ''' </summary>
    Public Property Map() As Map
        Get
            If IsDBNull(_row("Map_ID")) Then Return Nothing
            Return DirectCast(DirectCast(Parent, TransactionSettings).Parent, Site).Maps.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Map_ID")))
        End Get
        Set(ByVal value As Map)
            _propertyHistory.Add("Map", Map, Me, False, "", True, Nothing)
            _row("Map_ID") = If(value Is Nothing, CObj(DBNull.Value), value.ID)
            OnPropertyChanged(MapEventArgs)
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    Friend Sub Save(ByVal transaction As Common.DbTransaction)
        PreSave()
        DAL.ResponseInstruction.Save(_row, transaction)
    End Sub

    ''' <summary>
    ''' Reloads the setting's instruction row; with keepChanges the local edits stay.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        Dim currentRowVersion As Long = OriginalRowVersion
        DAL.ResponseInstruction.Populate(DirectCast(Parent, TransactionSettings).ID, keepChanges, modifiedIDs)
        If _row.RowState <> DataRowState.Detached Then CheckForChanges(currentRowVersion)
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(InstructionsEventArgs)
        OnPropertyChanged(LocationEventArgs)
        OnPropertyChanged(MapEventArgs)
    End Sub

End Class
