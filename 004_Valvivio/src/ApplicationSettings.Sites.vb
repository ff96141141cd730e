''' <summary>
''' The one list of site objects that every part of the program shares.
''' </summary>
Partial Public Class ApplicationSettings

    Private Shared _sites As New HelperClasses.MTObservableCollection(Of Site)

    ''' <summary>
    ''' One object per site: every list that shows a site shows this object, so a change made in
    ''' one place shows everywhere. Filled as users' site lists load, and by saved new sites.
    ''' </summary>
    Public Shared ReadOnly Property Sites As HelperClasses.MTObservableCollection(Of Site)
        Get
            Return _sites
        End Get
    End Property

End Class
