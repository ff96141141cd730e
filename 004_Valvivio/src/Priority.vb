Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' A priority of a site, which view filters give to the events they show.
''' </summary>
Public Class Priority
    Inherits UniqueBase

    ''' <summary>
    ''' Shared instances, reused for every notification of these properties.
    ''' </summary>
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly NumberEventArgs As New PropertyChangedEventArgs("Number")

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentSite As Site)
        MyBase.New(row, parentSite)
    End Sub

    Protected Friend Sub New(ByVal parentSite As Site)
        ' Creates a new data row under the site's ID; the item has no stored version until it is
        ' saved.
        MyBase.New(DAL.Priority.Create(parentSite.ID), parentSite)
    End Sub

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredName")>
    <StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthName")>
    Public Property Name() As String
        Get
            ' An empty column reads as Nothing, which the Required attribute reports as invalid.
            Return If(IsDBNull(_row("Name")), Nothing, _row("Name").ToString)
        End Get
        Set(ByVal value As String)
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            ' Nothing is stored as DBNull, so the column stays empty instead of holding an empty
            ' string.
            _row("Name") = If(value Is Nothing, CObj(DBNull.Value), value)
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The rank of the priority.
    ''' </summary>
    Public Property Number() As Integer
        Get
            ' An empty column reads as rank 0.
            Return If(IsDBNull(_row("Number")), 0, CInt(_row("Number")))
        End Get
        Set(ByVal value As Integer)
            ' Logs the old rank before the row changes; the new rank is read from the item when
            ' the log entry is written.
            _propertyHistory.Add("Number", Number, Me, False, "", True, Nothing)
            _row("Number") = value
            OnPropertyChanged(NumberEventArgs)
        End Set
    End Property

    Friend Sub Save(ByVal transaction As Common.DbTransaction)
        ' PreSave runs before every write; whether anything is written at all is decided by
        ' DAL.Priority.Save.
        PreSave()
        DAL.Priority.Save(_row, transaction)
    End Sub

    Public Overrides Function ToString() As String
        ' Returns Nothing while the name is unset.
        Return Name
    End Function

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(NumberEventArgs)
    End Sub

End Class
