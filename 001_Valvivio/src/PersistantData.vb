Imports System.ComponentModel

''' <summary>
''' State shared by the pages for the rest of the session: the site chosen to work in, which the
''' person search, the site setup pages and the person page preselect.
''' </summary>
Public Module PersistantData

    Public Event PropertyChanged As PropertyChangedEventHandler

    Private _currentSite As Site

    ''' <summary>
    ''' Nothing while no single site is chosen.
    ''' </summary>
    Public Property CurrentSite As Site
        Get
            Return _currentSite
        End Get
        Set(value As Site)
            _currentSite = value
            RaiseEvent PropertyChanged(Nothing, New PropertyChangedEventArgs("CurrentSite"))
        End Set
    End Property

End Module
