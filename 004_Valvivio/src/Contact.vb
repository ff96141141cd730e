Imports System.ComponentModel
Imports System.Data.Common

''' <summary>
''' A person to call when a response instruction applies, with the optional fields (such as a
''' phone number) shown for him.
''' </summary>
Public Class Contact
    Inherits UniqueBase

    Protected Shared ReadOnly PersonEventArgs As New PropertyChangedEventArgs("Person")

    Private _person As Person
    Private _optionalFields As ContactOptionalFieldList
    Private _link As DataRow

#Region "Constructors"
    Protected Friend Sub New(ByVal row As DataRow, ByVal responseInstruction As ResponseInstruction, ByVal person As Person)
        MyBase.New(row, responseInstruction)
        _person = person
    End Sub

    ''' <summary>
    ''' A new contact of the response instruction, written when the instruction is saved.
    ''' </summary>
    Public Sub New(ByVal responseInstruction As ResponseInstruction, ByVal person As Person)
        MyBase.New(DAL.Contact.Create(), responseInstruction)
        If person Is Nothing Then Throw New ArgumentNullException("person")
        _row("Person_ID") = person.ID
        _person = person
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Person As Person
        Get
            Return _person
        End Get
    End Property

    ''' <summary>
    ''' The optional fields of the person shown for this contact.
    ''' </summary>
    Public ReadOnly Property OptionalFields As ContactOptionalFieldList
        Get
            If _optionalFields Is Nothing Then _optionalFields = New ContactOptionalFieldList(Me)
            Return _optionalFields
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return MyBase.WasModified OrElse (_link IsNot Nothing AndAlso _link.RowState <> DataRowState.Unchanged)
        End Get
    End Property
#End Region

#Region "Saving"
    ''' <summary>
    ''' Writes the contact with its link to the response instruction and its optional fields; a
    ''' deleted contact loses the link first.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        Dim instructionID As Guid = CType(Parent, Base).ID
        If _row.RowState = DataRowState.Deleted Then
            If _optionalFields IsNot Nothing Then _optionalFields.Save(transaction)
            If _link IsNot Nothing Then DAL.JoinResponseInstructionContacts.Save(_link, transaction)
            DAL.Contact.Save(_row, transaction)
            Return
        End If

        Dim isNewContact As Boolean = IsNew
        PreSave()
        DAL.Contact.Save(_row, transaction)
        If isNewContact Then
            _link = DAL.JoinResponseInstructionContacts.Create(instructionID, ID)
            DAL.JoinResponseInstructionContacts.Save(_link, transaction)
        End If
        If _optionalFields IsNot Nothing Then _optionalFields.Save(transaction)
    End Sub

    ''' <summary>
    ''' Marks the contact, its link and its optional fields for deletion; Save writes it.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If _link Is Nothing Then _link = DAL.JoinResponseInstructionContacts.Find(CType(Parent, Base).ID, ID)
        If _link IsNot Nothing Then DAL.JoinResponseInstructionContacts.Delete(_link)
        If _optionalFields IsNot Nothing Then _optionalFields.Delete()
        DAL.Contact.Delete(_row)
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _link IsNot Nothing Then
            DAL.JoinResponseInstructionContacts.AcceptChanges(_link)
            _link = Nothing
        End If
        If _optionalFields IsNot Nothing Then _optionalFields.AcceptChanges()
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _link IsNot Nothing Then
            _link.RejectChanges()
            _link = Nothing
        End If
        If _optionalFields IsNot Nothing Then _optionalFields.RejectChanges()
        RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(PersonEventArgs)
    End Sub

    Public Overrides Function ToString() As String
        Return If(_person Is Nothing, String.Empty, _person.Name)
    End Function
#End Region

End Class
