' View model for view-filter setup that exposes a Site and a list of user options taken from the
' Principals collection of the current thread principal. The list is built on the first read of
' UserOptions. Each time Site is set, the list is rebuilt as a new instance, and then the Site and
' UserOptions change notices are raised in that order. Validate accepts every property and adds no
' errors itself.
Imports System.ComponentModel
Imports System.Threading

Friend Class ViewFilterSetupViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Each args object is created once and reused for every notice instead of being allocated on
    ''' each set.
    ''' </summary>
    Private SitePropertyChangedEventArgs As New PropertyChangedEventArgs("Site")
    Private UserOptionsPropertyChangedEventArgs As New PropertyChangedEventArgs("UserOptions")

#Region "Model Objects"
    Private _site As Site
    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            ' Setting Site fills a new list instance from the current principal, so bindings
            ' only see the new content after the UserOptions notice below.
            _site = value
            _userOptions = New List(Of ValvivioPrincipal)
            ' Thread.CurrentPrincipal must be a ValvivioPrincipal, or the CType cast throws.
            With CType(Thread.CurrentPrincipal, ValvivioPrincipal)
                If .Principals IsNot Nothing Then
                    For Each principal As ValvivioPrincipal In .Principals
                        _userOptions.Add(principal)
                    Next
                End If
            End With
            RaisePropertyChangedEvent(Me, SitePropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, UserOptionsPropertyChangedEventArgs)
        End Set
    End Property
    Private _userOptions As List(Of ValvivioPrincipal)
    Public ReadOnly Property UserOptions As List(Of ValvivioPrincipal)
        Get
            ' The list is built here only when it is read before any Site assignment; after an
            ' assignment, the setter has already filled it, and a Nothing Principals collection
            ' leaves it empty.
            If _userOptions Is Nothing Then
                'add current user
                _userOptions = New List(Of ValvivioPrincipal)
                With CType(Thread.CurrentPrincipal, ValvivioPrincipal)
                    If .Principals IsNot Nothing Then
                        For Each principal As ValvivioPrincipal In .Principals
                            _userOptions.Add(principal)
                        Next
                    End If
                End With
            End If
            Return _userOptions
        End Get
    End Property
#End Region

    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function
End Class
