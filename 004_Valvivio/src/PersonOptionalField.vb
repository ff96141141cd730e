Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

''' <summary>
''' A person's value of an optional field: of a common field (no site), or of a site field at one
''' site.
''' </summary>
Public Class PersonOptionalField
    Inherits UniqueBase

    Protected Shared ReadOnly ValueEventArgs As New PropertyChangedEventArgs("Value")
    Private ValueValidationContext As ValidationContext

#Region "Constructors"
    Protected Friend Sub New(ByVal row As DataRow, ByVal person As Person)
        MyBase.New(row, person)
        ValueValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Value"}
    End Sub

    ''' <summary>
    ''' A new value of the field for the person, at the site for a site field (site Nothing for a
    ''' common field). workingTable holds the rows of a person outside the shared table.
    ''' </summary>
    Protected Friend Sub New(ByVal person As Person, ByVal field As OptionalField, ByVal site As Site, ByVal workingTable As DataTable)
        MyBase.New(If(site Is Nothing, DAL.PersonOptionalFields.Create(person, workingTable), DAL.PersonOptionalFieldsSite.Create(person, workingTable)), person)
        ValueValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Value"}
        _row("Person_ID") = person.ID
        _row("OptionalField_ID") = field.ID
        _row("Site_ID") = If(site Is Nothing, DBNull.Value, CType(site.ID, Object))
        _row("Value") = String.Empty
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Person As Person
        Get
            Return TryCast(Parent, Person)
        End Get
    End Property

    Public ReadOnly Property OptionalFieldID As Guid
        Get
            Return CType(_row("OptionalField_ID", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)), Guid)
        End Get
    End Property

    ''' <summary>
    ''' The field's definition, among the common or the site optional fields.
    ''' </summary>
    Public ReadOnly Property OptionalField As OptionalField
        Get
            Dim fieldID As Guid = OptionalFieldID
            Dim fields As OptionalFieldList = If(IsSiteValue, ApplicationSettings.SiteOptionalFields, ApplicationSettings.CommonOptionalFields)
            Return fields.FirstOrDefault(Function(f) f.ID = fieldID)
        End Get
    End Property

    ''' <summary>
    ''' The site of a site field's value; Guid.Empty for a common field.
    ''' </summary>
    Public ReadOnly Property SiteID As Guid
        Get
            Dim value As Object = _row("Site_ID", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
            Return If(IsDBNull(value), Guid.Empty, CType(value, Guid))
        End Get
    End Property

    ''' <summary>
    ''' The table the value's row is kept in.
    ''' </summary>
    Friend ReadOnly Property RowTable As DataTable
        Get
            Return _row.Table
        End Get
    End Property

    Friend ReadOnly Property IsSiteValue As Boolean
        Get
            Return SiteID <> Guid.Empty
        End Get
    End Property

    <StringLength(100, ErrorMessageResourceName:="LengthOptionalFieldValue", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Value As String
        Get
            If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Value")) Then Return String.Empty
            Return CStr(_row("Value"))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, ValueValidationContext)
            If String.Equals(Me.Value, If(value, String.Empty)) Then Return
            Dim field As OptionalField = OptionalField
            _propertyHistory.Add(If(field Is Nothing, "Value", field.Name), Me.Value, Me, False, "", True, Nothing)
            _row("Value") = If(value, String.Empty)
            OnPropertyChanged(ValueEventArgs)
        End Set
    End Property
#End Region

#Region "Saving"
    ''' <summary>
    ''' Writes the value when it is new, changed or deleted.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        If IsSiteValue Then
            DAL.PersonOptionalFieldsSite.Save(_row, transaction)
        Else
            DAL.PersonOptionalFields.Save(_row, transaction)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        If IsSiteValue Then
            DAL.PersonOptionalFieldsSite.Delete(_row)
        Else
            DAL.PersonOptionalFields.Delete(_row)
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(ValueEventArgs)
    End Sub

    Public Overrides Function ToString() As String
        Return Value
    End Function
#End Region

#Region "Shared Methods"
    ''' <summary>
    ''' The values people have for the field, the most used first.
    ''' </summary>
    Public Shared Function GetExistingValues(ByVal field As OptionalField) As List(Of Object)
        If field Is Nothing Then Return New List(Of Object)
        Return DAL.PersonOptionalFields.GetExistingValues(field.ID)
    End Function

    ''' <summary>
    ''' The values people have for the site field at the site, the most used first.
    ''' </summary>
    Public Shared Function GetExistingValues(ByVal field As OptionalField, ByVal site As Site) As List(Of Object)
        If field Is Nothing OrElse site Is Nothing Then Return New List(Of Object)
        Return DAL.PersonOptionalFields.GetExistingValues(field.ID, site.ID)
    End Function
#End Region

End Class
