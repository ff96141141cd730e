' Holds a busy flag and a busy message and raises PropertyChanged with the matching property name
' after each assignment, so bound views can refresh. The event fires on every set, even when the
' new value equals the old one.
Imports System.ComponentModel

Public Class ApplicationState
    Implements INotifyPropertyChanged

    Private _isBusy As Boolean
    Public Property IsBusy() As Boolean
        Get
            Return _isBusy
        End Get
        Set(value As Boolean)
            _isBusy = value

            OnPropertyChanged(New PropertyChangedEventArgs("IsBusy"))
        End Set
    End Property

    Private _busyMessage As String
    Public Property BusyMessage() As String
        Get
            Return _busyMessage
        End Get
        Set(value As String)
            _busyMessage = value

            OnPropertyChanged(New PropertyChangedEventArgs("BusyMessage"))
        End Set
    End Property

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so setting either property before
    ''' anything binds is harmless.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
