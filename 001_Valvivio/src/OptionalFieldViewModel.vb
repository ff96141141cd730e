''' <summary>
''' Builds, once in the constructor, a list of three value type choices, each pairing a prompt key
''' with a .NET type, in the order string, Double, Date. The setter raises no change notice, so a
''' replaced collection shows only after a view reads the property again.
''' </summary>
Class OptionalFieldViewModel
#Region "Private Properties"
    Private _OptionalFieldValueTypeOptions As ObjectModel.ObservableCollection(Of TypeListItem)
#End Region
#Region "Public Properties"
    Public Property OptionalFieldValueTypeOptions() As ObjectModel.ObservableCollection(Of TypeListItem)
        Get
            Return Me._OptionalFieldValueTypeOptions
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of TypeListItem))
            Me._OptionalFieldValueTypeOptions = value
        End Set
    End Property
#End Region
#Region "Constructor"
    Public Sub New()
        Me.OptionalFieldValueTypeOptions = New ObjectModel.ObservableCollection(Of TypeListItem)
        Me.OptionalFieldValueTypeOptions.Add(New TypeListItem("StringPrompt", GetType(String)))
        Me.OptionalFieldValueTypeOptions.Add(New TypeListItem("IntegerPrompt", GetType(Double)))
        Me.OptionalFieldValueTypeOptions.Add(New TypeListItem("DatePrompt", GetType(Date)))
    End Sub
#End Region
End Class
