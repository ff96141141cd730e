Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' The name the installation gives to one event type of one device type, shown instead of the
''' event type's own name.
''' </summary>
Public Class CustomTransactionName
    Inherits Base
    Implements INotifyPropertyChanged

    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    Public ReadOnly Property DeviceType() As Enums.DeviceType
        Get
            ' A deleted row has no current values, so its column is read from the Original
            ' version; any other row is read through Default, which gives the proposed value while
            ' an edit is open and the current one otherwise.
            Return CType(CInt(_row("DeviceType", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))), Enums.DeviceType)
        End Get
    End Property

    ''' <summary>
    ''' The event type, read with the enum of the device type.
    ''' </summary>
    Public ReadOnly Property TransactionType() As [Enum]
        Get
            ' The stored code is a plain integer whose meaning depends on DeviceType. For example,
            ' the same code of 5 is returned as a DoorTransactions member for a Door and as a
            ' ReaderAndKeypadTransactions member for a Reader.
            Dim code As Integer = CInt(_row("TransactionType", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)))
            Select Case DeviceType
                Case Enums.DeviceType.Door
                    Return CType(code, Enums.DoorTransactions)
                Case Enums.DeviceType.Reader
                    Return CType(code, Enums.ReaderAndKeypadTransactions)
                Case Enums.DeviceType.AuxiliaryOutput
                    Return CType(code, Enums.OutputTransactions)
                Case Enums.DeviceType.Input
                    Return CType(code, Enums.InputTransactions)
                ' ACU and ECU panels share one enum.
                Case Enums.DeviceType.ACU, Enums.DeviceType.ECU
                    Return CType(code, Enums.PanelTransactions)
                Case Enums.DeviceType.Floor
                    Return CType(code, Enums.FloorTransactions)
                Case Enums.DeviceType.ICU
                    Return CType(code, Enums.IntrusionPanelTransactions)
                Case Enums.DeviceType.IntrusionPartition
                    Return CType(code, Enums.IntrusionPartitionTransactions)
                Case Enums.DeviceType.IntrusionZone
                    Return CType(code, Enums.IntrusionZoneTransactions)
                Case Enums.DeviceType.IntrusionArea
                    Return CType(code, Enums.IntrusionAreaTransactions)
                Case Enums.DeviceType.EPlexDoor
                    Return CType(code, Enums.EPlexTransactions)
            End Select
            ' Device types with no case here fall back to the general TransactionType enum.
            Return CType(code, Enums.TransactionType)
        End Get
    End Property

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredName")>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthName")>
    Public Property Name() As String
        Get
            ' DBNull is read as Nothing, so the Required rule sees a missing name.
            Return If(IsDBNull(_row("Name")), Nothing, _row("Name").ToString)
        End Get
        Set(ByVal value As String)
            ' The old value goes to the history before the row changes, because Name reads the row
            ' and would already return the new value afterwards.
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            ' Nothing is written as DBNull, which the getter turns back into Nothing.
            _row("Name") = If(value Is Nothing, CObj(DBNull.Value), value)
            MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, NameEventArgs))
        End Set
    End Property

    ''' <summary>
    ''' The installation's name for the event type of the device type; empty when it gives none.
    ''' </summary>
    Public Shared Function CustomNameExists(ByVal deviceType As [Enum], ByVal transactionType As [Enum]) As String
        ' Both sides are compared as integers because the arguments arrive as any Enum type. The
        ' first name with the same device and event numbers wins.
        Dim custom As CustomTransactionName = ApplicationSettings.CustomTransactionNames.FirstOrDefault(
            Function(x) CInt(x.DeviceType) = Convert.ToInt32(deviceType) AndAlso Convert.ToInt32(x.TransactionType) = Convert.ToInt32(transactionType))
        ' An event type with no custom name gives String.Empty, never Nothing.
        Return If(custom Is Nothing, String.Empty, custom.Name)
    End Function

    ''' <summary>
    ''' The row is written inside the caller's transaction, so CustomTransactionNameList.Save can
    ''' commit or roll back every name together.
    ''' </summary>
    Friend Sub Save(ByVal transaction As Common.DbTransaction)
        DAL.CustomTransactionName.Save(_row, transaction)
    End Sub

    ''' <summary>
    ''' Name is the only property this class notifies, so a refresh from Base announces only Name.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, NameEventArgs))
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
