Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' An action that runs a command when the event comes in, during or outside its time zone.
''' </summary>
Public Class CommandAction
    Inherits EventAction

    Protected Shared ReadOnly CommandEventArgs As New PropertyChangedEventArgs("Command")
    Protected Shared ReadOnly DuringTimeZoneEventArgs As New PropertyChangedEventArgs("DuringTimeZone")

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
    End Sub

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        ' A new action runs while the all-day time zone is on, so a command fires whenever its
        ' event arrives until a time zone is chosen.
        MyBase.New(DAL.CommandAction.Create(), parentTransactionSettings)
        _row("DuringTimeZone") = True
        _row("TimeZone_ID") = DAL.TimeZone.AllDayTimeZoneID
    End Sub

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredCommand")>
    <StringLength(255, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthCommand")>
    Public Property Command() As String
        Get
            ' A null column reads as Nothing rather than an empty string, which lets the Required
            ' check reject it.
            Return If(IsDBNull(_row("Command")), Nothing, _row("Command").ToString)
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("Command", Command, Me, False, "", True, Nothing)
            ' CObj gives both branches the type Object, so Nothing is stored as DBNull and not
            ' converted to a string.
            _row("Command") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(CommandEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' True: the command runs while the time zone is on; False: while it is off.
    ''' </summary>
    Public Property DuringTimeZone() As Boolean
        Get
            ' A null column reads as False, which means the command runs while the time zone is
            ' off.
            Return Not IsDBNull(_row("DuringTimeZone")) AndAlso CBool(_row("DuringTimeZone"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("DuringTimeZone", DuringTimeZone, Me, False, "", True, Nothing)
            _row("DuringTimeZone") = value
            OnPropertyChanged(DuringTimeZoneEventArgs)
        End Set
    End Property

    Protected Overrides Function FindLinkRow(ByVal transactionSettingsID As Guid) As DataRow
        ' The action is tied to each transaction settings record through a join row, found by the
        ' pair of settings ID and this action's ID.
        Return DAL.JoinTransactionSettingsCommandActions.Find(transactionSettingsID, ID)
    End Function

    Protected Overrides Function CreateLinkRow(ByVal transactionSettingsID As Guid) As DataRow
        Return DAL.JoinTransactionSettingsCommandActions.Create(transactionSettingsID, ID)
    End Function

    Protected Overrides Sub SaveLinkRow(ByVal transaction As Common.DbTransaction)
        ' The join row is saved separately from the action row, through the transaction passed in.
        DAL.JoinTransactionSettingsCommandActions.Save(LinkRow, transaction)
    End Sub

    Friend Overrides Sub Save(ByVal transaction As Common.DbTransaction)
        ' Only the action's own row is written here; its join row goes through SaveLinkRow.
        DAL.CommandAction.Save(_row, transaction)
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        ' Both properties are announced after the base properties, so bound views refresh every
        ' field after a reload or reject.
        OnPropertyChanged(CommandEventArgs)
        OnPropertyChanged(DuringTimeZoneEventArgs)
    End Sub

End Class
