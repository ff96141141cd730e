Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Runtime.Serialization

''' <summary>
''' Base of the hardware kept in one row of its own table: panels, doors, readers, inputs, outputs,
''' IOCBs, floors, intrusion devices, E-Plex doors and gateways. Besides its row a device has a
''' status row in DeviceStatus (keyed by its ID) that the communication server updates, a name,
''' number and location, and at most one image.
''' </summary>
<DataContract()>
Public MustInherit Class Device
    Inherits UniqueBase

    Private _statusRow As DataRow
    Private _photos As ValvivioImageList

    Private NameValidationContext As Object
    Private LocationValidationContext As Object

    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly LocationEventArgs As New PropertyChangedEventArgs("Location")
    Protected Shared ReadOnly PhotoEventArgs As New PropertyChangedEventArgs("Photo")
    Private Shared ReadOnly DeviceStatusEventArgs As New PropertyChangedEventArgs("Status")

#Region "Constructors"

    ''' <summary>
    ''' A device loaded from the database.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Object)
        MyBase.New(row, parent)
        NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
        LocationValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Location"}
    End Sub

    ''' <summary>
    ''' A new device with the given number; its status row is made with it and saved with it.
    ''' </summary>
    Protected Sub New(ByVal row As DataRow, ByVal parent As Object, ByVal number As Integer)
        Me.New(row, parent)
        _row("Number") = number
        If _row.Table.Columns.Contains("Deleted") Then _row("Deleted") = False
        _statusRow = DAL.DeviceStatus.Create(ID)
    End Sub

#End Region

#Region "Properties"

    <DataMember(Name:="Name", Order:=0)>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Overridable Property Name() As String
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Name")) Then Return String.Empty
            Return CStr(_row("Name"))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, NameValidationContext)
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' A device reads as its name where the code joins or lists devices (the readers of the
    ''' alarm watch and people-by-hour report settings).
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' The device's number on its panel (door 1, input 3...), as the panel counts them; 0 for a
    ''' row without one.
    ''' </summary>
    Public ReadOnly Property Number() As Integer
        Get
            If _row.RowState = DataRowState.Deleted Then Return CInt(_row("Number", DataRowVersion.Original))
            If IsDBNull(_row("Number")) Then Return 0
            Return CInt(_row("Number"))
        End Get
    End Property

    <StringLength(255, ErrorMessageResourceName:="LengthLocation", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Location() As String
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Location")) Then Return String.Empty
            Return CStr(_row("Location"))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, LocationValidationContext)
            _propertyHistory.Add("Location", Location, Me, False, "", True, Nothing)
            _row("Location") = value
            OnPropertyChanged(LocationEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The device's status as the communication server last reported it; Unknown without a status
    ''' row. Panels and intrusion devices read it as their own enum.
    ''' </summary>
    Public Overridable Property Status() As [Enum]
        Get
            If StatusRow Is Nothing OrElse StatusRow.RowState = DataRowState.Deleted OrElse IsDBNull(StatusRow("Status")) Then Return Enums.DeviceStatus.Unknown
            Return CType(CInt(StatusRow("Status")), Enums.DeviceStatus)
        End Get
        Set(ByVal value As [Enum])
            _propertyHistory.Add("Status", Status, Me, False, "", True, Nothing)
            StatusRow("Status") = value
            OnPropertyChanged(DeviceStatusEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The device's row of DeviceStatus. A new device gets a new row; a stored device without one
    ''' gets one too, which its next save writes.
    ''' </summary>
    Protected Friend ReadOnly Property StatusRow() As DataRow
        Get
            If _statusRow Is Nothing Then
                If Not IsNew Then _statusRow = DAL.DeviceStatus.GetStatus(ID)
                If _statusRow Is Nothing Then _statusRow = DAL.DeviceStatus.Create(ID)
            End If
            Return _statusRow
        End Get
    End Property

    ''' <summary>
    ''' The device's image, at most one. Setting it (Nothing removes it) saves at once.
    ''' </summary>
    Public Property Photo() As ValvivioImage
        Get
            If _photos Is Nothing Then _photos = New ValvivioImageList(Me)
            If _photos.Count <> 0 Then Return _photos(0)
            Return Nothing
        End Get
        Set(ByVal value As ValvivioImage)
            If _photos Is Nothing Then _photos = New ValvivioImageList(Me)
            If _photos.Count > 0 Then _photos.Remove(_photos(0))
            If value IsNot Nothing Then _photos.Add(value)
            SavePhoto()
            OnPropertyChanged(PhotoEventArgs)
        End Set
    End Property

#End Region

#Region "Status"

    ''' <summary>
    ''' Reloads the status row from the database and announces the status.
    ''' </summary>
    Public Overridable Sub RefreshStatus()
        If Not IsNew Then
            Dim row As DataRow = DAL.DeviceStatus.GetStatus(ID)
            If row IsNot Nothing Then _statusRow = row
        End If
        OnPropertyChanged(DeviceStatusEventArgs)
    End Sub

    ''' <summary>
    ''' Writes the status row in the device's transaction: added with a new device, deleted with a
    ''' deleted one.
    ''' </summary>
    Protected Sub SaveStatusRow(ByVal transaction As DbTransaction)
        If _statusRow Is Nothing Then Return
        If _row.RowState = DataRowState.Deleted Then
            DAL.DeviceStatus.Delete(_statusRow)
        Else
            DAL.DeviceStatus.Add(_statusRow)
        End If
        If _statusRow.RowState <> DataRowState.Unchanged AndAlso _statusRow.RowState <> DataRowState.Detached Then
            DAL.DeviceStatus.Save(_statusRow, transaction)
        End If
    End Sub

#End Region

#Region "Saving"

    ''' <summary>
    ''' Prepares the row for saving (see Base.PreSave). The device classes override it to put
    ''' their row into its table first.
    ''' </summary>
    Protected Overridable Shadows Sub PreSave()
        MyBase.PreSave()
    End Sub

    ''' <summary>
    ''' Writes a changed door or E-Plex door, the devices without a Save of their own, with its
    ''' status row in the transaction; a deleted one is deleted. The others save themselves.
    ''' </summary>
    Protected Friend Sub Save(ByVal transaction As DbTransaction)
        If Not WasModified Then Return
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        Select Case Me.GetType
            Case GetType(Door) : DAL.Door.Save(_row, transaction)
            Case GetType(EPlexDoor) : DAL.EPlexDoor.Save(_row, transaction)
        End Select
        SaveStatusRow(transaction)
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _statusRow IsNot Nothing AndAlso _statusRow.RowState <> DataRowState.Detached Then DAL.DeviceStatus.AcceptChanges(_statusRow)
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _statusRow IsNot Nothing Then DAL.Common.RejectChanges(_statusRow)
    End Sub

    Private Sub SavePhoto()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Dim saveOk As Boolean = False
        Using conn As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(conn) Then Return
            Using trans As DbTransaction = conn.BeginTransaction()
                Try
                    _photos.Save(trans)
                    trans.Commit()
                    saveOk = True
                Catch ex As Exception
                    LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                    trans.Rollback()
                End Try
            End Using
        End Using
        If saveOk Then
            _photos.AcceptChanges()
        Else
            _photos.RejectChanges()
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(LocationEventArgs)
    End Sub

#End Region

    ''' <summary>
    ''' The stored name of a device given by its DeviceType and ID, read on the caller's open
    ''' connection; an empty string when it is not found.
    ''' </summary>
    Public Shared Function GetName(ByVal deviceType As Enums.DeviceType, ByVal deviceID As Guid, ByVal connection As DbConnection) As String
        Return DAL.Devices.GetName(deviceType, deviceID, connection)
    End Function

End Class
