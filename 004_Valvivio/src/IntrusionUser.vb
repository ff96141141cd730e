Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Valvivio.Enums

''' <summary>
''' A user (code holder) of an intrusion panel, known to the panel by its number and PIN. The arm
''' and disarm commands send the code of a user the panel already has, where there is one; the user
''' uploads that of a user it has not received yet (see Updated).
''' </summary>
Public Class IntrusionUser
    Inherits UniqueBase

    Private _savedSystemTransaction As SystemTransaction = Nothing
    Private NameValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Private PINValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PIN"}

    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly PINEventArgs As New PropertyChangedEventArgs("PIN")
    Protected Shared ReadOnly DescriptionEventArgs As New PropertyChangedEventArgs("Description")
    Protected Shared ReadOnly IsActiveEventArgs As New PropertyChangedEventArgs("IsActive")

#Region " properties "

    Public Shadows ReadOnly Property Parent() As ICU
        Get
            Return CType(MyBase.Parent, ICU)
        End Get
    End Property

    Public ReadOnly Property Number() As Integer
        Get
            Return CInt(_row("Number", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)))
        End Get
    End Property

    <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name() As String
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
    ''' The user's code on the panel; no two users of a panel share one.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredIntrusionUserPIN", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property PIN() As Integer
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("PIN")) Then Return 0
            Return CInt(_row("PIN"))
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, PINValidationContext)
            If value <> PIN AndAlso DAL.IntrusionUser.PINExists(value, Parent.ID) Then Throw New ArgumentException(GetDataValidationResource("PINAlreadyUsed"))
            _propertyHistory.Add("PIN", PIN, Me, True, "", True, Nothing)
            _row("PIN") = value
            OnPropertyChanged(PINEventArgs)
        End Set
    End Property

    Public Property Description() As String
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Description")) Then Return String.Empty
            Return CStr(_row("Description"))
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("Description", Description, Me, False, "", True, Nothing)
            _row("Description") = value
            OnPropertyChanged(DescriptionEventArgs)
        End Set
    End Property

    Public Property IsActive() As Boolean
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("IsActive")) Then Return False
            Return CBool(_row("IsActive"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("IsActive", IsActive, Me, False, "", True, Nothing)
            _row("IsActive") = value
            OnPropertyChanged(IsActiveEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' True while the user stands as saved, so the panel has its code from the last user upload;
    ''' False for a new or edited user.
    ''' </summary>
    Public ReadOnly Property Updated() As Boolean
        Get
            Return Not IsNew AndAlso _row.RowState = DataRowState.Unchanged
        End Get
    End Property

    ''' <summary>
    ''' True for an active user whose new or edited code still has to reach the panel. The panel
    ''' takes user programming only while disarmed, so the client refuses to save such a user while
    ''' a partition is armed.
    ''' </summary>
    Public ReadOnly Property IsArmed() As Boolean
        Get
            Return IsActive AndAlso Not Updated
        End Get
    End Property

#End Region

#Region " Not Externally Creatable "

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ICU)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' A new, inactive user of the panel with the given number.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As ICU, ByVal number As Integer)
        MyBase.New(DAL.IntrusionUser.Create(), parent)
        _row("Panel_ID") = parent.ID
        _row("Number") = number
        _row("Name") = String.Format("{0} # {1}", Utils.GetResource("User"), number)
        _row("PIN") = 0
        _row("IsActive") = False
        _row("Deleted") = False
    End Sub

#End Region

#Region " Storage "

    Protected Friend Overrides Sub Delete()
        DAL.IntrusionUser.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Writes a changed user, with an audit record of its changes.
    ''' </summary>
    Protected Friend Sub Save(ByVal transaction As DbTransaction)
        If Not WasModified Then Return
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        Dim action As SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            action = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            action = SystemTransactionType.Deleted
        Else
            action = SystemTransactionType.Updated
        End If

        If _row.RowState <> DataRowState.Deleted Then
            PreSave()
            DAL.IntrusionUser.Add(_row)
        End If
        DAL.IntrusionUser.Save(_row, transaction)

        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(action, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Parent.Parent, Site), "", "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _row.RowState <> DataRowState.Detached Then RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(PINEventArgs)
        OnPropertyChanged(DescriptionEventArgs)
        OnPropertyChanged(IsActiveEventArgs)
    End Sub

#End Region

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
