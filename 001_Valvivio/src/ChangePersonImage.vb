''' <summary>
''' The "choose photo" dialog of a card template's person image: the person's stored photos, one
''' of which is picked. The dialog's Close command keeps the choice, Cancel drops it.
''' </summary>
Friend Class ChangePersonImage
    Inherits DialogViewModel

    Public Property Person As Person

    ''' <summary>
    ''' The photos to choose from: every photo stored for the person.
    ''' </summary>
    Public ReadOnly Property Images As ValvivioImageList
        Get
            If Person Is Nothing Then Return Nothing
            Return Person.Photos
        End Get
    End Property

    Public Property SelectedImage As ValvivioImage

End Class
