Imports Valvivio.HelperClasses

Namespace Model
''' <summary>
''' The person types of the installation: Employee first, Visitor second, then the others. One
''' list is shared by the whole program (ApplicationSettings.PersonTypes, also reachable here as
''' PersonTypes for the import page).
''' </summary>
Public Class PersonTypeList
    Inherits MTObservableCollection(Of PersonType)

    Protected Friend Sub New()
        MyBase.New(DAL.PersonType.GetPersonTypes())
    End Sub

    ''' <summary>
    ''' The shared list, ApplicationSettings.PersonTypes.
    ''' </summary>
    Public Shared ReadOnly Property PersonTypes As PersonTypeList
        Get
            Return ApplicationSettings.PersonTypes
        End Get
    End Property

    ''' <summary>
    ''' Reloads the types: types gone from the database leave, new ones join at the end, the
    ''' others announce their changes. Without keepChanges, pending edits are dropped.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        Dim previousVersion As Long = DAL.PersonType.GetMaxRowVersion()
        If Not keepChanges Then
            For Each item As PersonType In Items.ToList
                item.RejectChanges()
            Next
        End If
        Dim loaded As List(Of PersonType) = DAL.PersonType.GetPersonTypes().ToList

        For Each item As PersonType In Items.ToList
            If Not item.IsNew AndAlso Not loaded.Any(Function(l) l.ID = item.ID) Then
                Remove(item)
            Else
                item.CheckForChanges(previousVersion)
            End If
        Next
        For Each candidate As PersonType In loaded
            If Items.Any(Function(i) i.ID = candidate.ID) Then
                candidate.Dispose()
            Else
                Add(candidate)
            End If
        Next
    End Sub
End Class
End Namespace
