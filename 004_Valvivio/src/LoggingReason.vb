Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' A reason an operator gives when logging settings are changed, chosen from a list kept for the
''' whole installation.
''' </summary>
Public Class LoggingReason
    Inherits UniqueBase

    Protected Shared ReadOnly ReasonEventArgs As New PropertyChangedEventArgs("Reason")

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredReason")>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthReason")>
    Public Property Reason() As String
        Get
            Return If(IsDBNull(_row("Reason")), Nothing, _row("Reason").ToString)
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("Reason", Reason, Me, False, "", True, Nothing)
            _row("Reason") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(ReasonEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' True when logging settings name this reason, which then cannot be deleted.
    ''' </summary>
    Public ReadOnly Property IsAssigned() As Boolean
        Get
            Return Not IsNew AndAlso DAL.LoggingReason.IsAssigned(ID)
        End Get
    End Property

    ''' <summary>
    ''' Marks the reason deleted; a reason in use is refused.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If IsAssigned Then Throw New InvalidOperationException(Utils.GetDataValidationResource("AssignedLoggingReasonCannotBeDeleted"))
        DAL.LoggingReason.Delete(_row)
    End Sub

    Friend Sub Save(ByVal transaction As Common.DbTransaction)
        PreSave()
        DAL.LoggingReason.Save(_row, transaction)
    End Sub

    Public Overrides Function ToString() As String
        Return Reason
    End Function

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(ReasonEventArgs)
    End Sub

End Class
