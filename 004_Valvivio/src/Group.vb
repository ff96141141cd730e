Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Runtime.Serialization

''' <summary>
''' An access group of a site. A site's groups are made all at once, numbered 1 to
''' Site.MaxGroups, when the site is created (DAL.Group.CreateGroups); users name them, switch
''' them on and give them access levels. Credentials get access through the groups assigned to
''' them.
''' </summary>
<DataContract(Name:="Group")> _
Public Class Group
    Inherits UniqueBase

#Region "Fields"

    Private NameValidationContext As ValidationContext

    Private _savedSystemTransaction As SystemTransaction

    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly ActiveEventArgs As New PropertyChangedEventArgs("Active")
    Protected Shared ReadOnly IsVisitorEventArgs As New PropertyChangedEventArgs("IsVisitor")
    Protected Shared ReadOnly IsEPlexEventArgs As New PropertyChangedEventArgs("IsEPlex")
    Protected Shared ReadOnly IntrusionUserNumberEventArgs As New PropertyChangedEventArgs("IntrusionUserNumber")

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow, ByVal site As Site)
        MyBase.New(row, site)
        NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The group's number within its site, the number the panels know it by.
    ''' </summary>
    <DataMember(Name:="Number", Order:=0)> _
    Public ReadOnly Property Number() As Integer
        Get
            Return CInt(ReadValue("Number", 0))
        End Get
    End Property

    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    <DataMember(Name:="Name", Order:=1)> _
    Public Property Name() As String
        Get
            Return CStr(ReadValue("Name", String.Empty))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, NameValidationContext)
            _propertyHistory.Add("Name", Name, Me)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Only active groups are sent to the panels.
    ''' </summary>
    Public Property Active() As Boolean
        Get
            Return CBool(ReadValue("Active", False))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("Active", Active, Me)
            _row("Active") = value
            OnPropertyChanged(ActiveEventArgs)
        End Set
    End Property

    Public Property IsVisitor() As Boolean
        Get
            Return CBool(ReadValue("IsVisitor", False))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("IsVisitor", IsVisitor, Me)
            _row("IsVisitor") = value
            OnPropertyChanged(IsVisitorEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' E-Plex groups give access to E-Plex locks and are sent to the lock server.
    ''' </summary>
    Public Property IsEPlex() As Boolean
        Get
            Return CBool(ReadValue("IsEPlex", False))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("IsEPlex", IsEPlex, Me)
            _row("IsEPlex") = value
            OnPropertyChanged(IsEPlexEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The intrusion panel user the group stands for; Nothing when none.
    ''' </summary>
    Public Property IntrusionUserNumber() As Integer?
        Get
            Dim value As Object = ReadValue("IntrusionUserNumber", Nothing)
            Return If(value Is Nothing, CType(Nothing, Integer?), CInt(value))
        End Get
        Set(ByVal value As Integer?)
            _propertyHistory.Add("IntrusionUserNumber", IntrusionUserNumber, Me)
            _row("IntrusionUserNumber") = If(value.HasValue, CType(value.Value, Object), DBNull.Value)
            OnPropertyChanged(IntrusionUserNumberEventArgs)
        End Set
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged AndAlso _row.RowState <> DataRowState.Detached
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' The door, elevator and E-Plex access levels of the group, as the tables DoorGAL,
    ''' ElevatorGAL and EplexGAL (name, time zone ID, time zone name, display colour). Nothing
    ''' while the database cannot be reached.
    ''' </summary>
    Public Function GetGroupAccessLevels() As DataSet
        Return DAL.Group.GetGroupAccessLevels(ID)
    End Function

    Friend Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.Group.Add(_row)
    End Sub

    ''' <summary>
    ''' Writes the group's changes and their system log entry inside the transaction.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If Not WasModified Then Return
        If _row.RowState <> DataRowState.Deleted AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Groups") Then Throw New Security.SecurityException

        If _row.RowState <> DataRowState.Deleted Then PreSave()

        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = Nothing
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, New List(Of Object) From {Me}, _propertyHistory, Parent)
            _savedSystemTransaction.Save(transaction)
        End If

        DAL.Group.Save(_row, transaction)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.Group.Delete(_row)
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        If _row.RowState = DataRowState.Unchanged Then Return
        MyBase.RejectChanges()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(ActiveEventArgs)
        OnPropertyChanged(IsVisitorEventArgs)
        OnPropertyChanged(IsEPlexEventArgs)
        OnPropertyChanged(IntrusionUserNumberEventArgs)
    End Sub

    ''' <summary>
    ''' Example: "12 - Cleaners".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0} - {1}", Number, Name)
    End Function

    ''' <summary>
    ''' The column's value, its loaded value for a deleted row, or defaultValue for NULL.
    ''' </summary>
    Private Function ReadValue(ByVal columnName As String, ByVal defaultValue As Object) As Object
        Dim value As Object = If(_row.RowState = DataRowState.Deleted, _row(columnName, DataRowVersion.Original), _row(columnName))
        Return If(IsDBNull(value), defaultValue, value)
    End Function

#End Region

End Class
