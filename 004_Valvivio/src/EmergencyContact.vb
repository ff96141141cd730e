Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

''' <summary>
''' An emergency service to call when a response instruction applies: its number and what it is.
''' </summary>
Public Class EmergencyContact
    Inherits UniqueBase

    Protected Shared ReadOnly NumberEventArgs As New PropertyChangedEventArgs("Number")
    Protected Shared ReadOnly DetailsEventArgs As New PropertyChangedEventArgs("Details")
    ''' <summary>
    ''' One context per instance, made in each constructor, lets the Details setter check the
    ''' StringLength rule without building a context on every assignment.
    ''' </summary>
    Private DetailsValidationContext As ValidationContext

#Region "Constructors"
    Protected Friend Sub New(ByVal row As DataRow, ByVal responseInstruction As ResponseInstruction)
        MyBase.New(row, responseInstruction)
        DetailsValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Details"}
    End Sub

    ''' <summary>
    ''' A new emergency contact of the response instruction, written when the instruction is saved.
    ''' </summary>
    Public Sub New(ByVal responseInstruction As ResponseInstruction, ByVal details As String)
        MyBase.New(DAL.EmergencyContact.Create(), responseInstruction)
        DetailsValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Details"}
        ' A new contact starts with number 0, and with empty text in place of Nothing. These
        ' values go straight into the row, so the Details setter's length check is not applied
        ' here.
        _row("ResponseInstruction_ID") = responseInstruction.ID
        _row("Number") = 0
        _row("Details") = If(details, String.Empty)
    End Sub
#End Region

#Region "Properties"
    Public Property Number As Integer
        Get
            ' A null number reads as 0, the same as a new contact's number.
            If IsDBNull(_row("Number")) Then Return 0
            Return CInt(_row("Number"))
        End Get
        Set(ByVal value As Integer)
            _propertyHistory.Add("Number", Number, Me, False, "", True, Nothing)
            _row("Number") = value
            OnPropertyChanged(NumberEventArgs)
        End Set
    End Property

    <StringLength(255, ErrorMessageResourceName:="LengthDescription", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Details As String
        Get
            If IsDBNull(_row("Details")) Then Return String.Empty
            Return CStr(_row("Details"))
        End Get
        Set(ByVal value As String)
            ' Text over 255 characters throws ValidationException before the history or the row is
            ' touched, so a rejected value leaves both as they were. StringLength accepts Nothing,
            ' which is then stored as empty text.
            Validator.ValidateProperty(value, DetailsValidationContext)
            _propertyHistory.Add("Details", Details, Me, False, "", True, Nothing)
            _row("Details") = If(value, String.Empty)
            OnPropertyChanged(DetailsEventArgs)
        End Set
    End Property
#End Region

#Region "Saving"
    ''' <summary>
    ''' Writes the contact when it is new, changed or deleted.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        ' An unchanged row is not written at all. PreSave runs only for rows written as inserts or
        ' updates. Deleted rows go straight to the data layer.
        If _row.RowState = DataRowState.Unchanged Then Return
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        DAL.EmergencyContact.Save(_row, transaction)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.EmergencyContact.Delete(_row)
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NumberEventArgs)
        OnPropertyChanged(DetailsEventArgs)
    End Sub

    Public Overrides Function ToString() As String
        ' Number 5 with details "Fire" gives "5 Fire". A new contact with no details gives "0 "
        ' (number, then a trailing space).
        Return String.Format("{0} {1}", Number, Details)
    End Function
#End Region

End Class
