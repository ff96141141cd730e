' Wraps one reader of one site so a UI checkbox can show and switch whether that reader is in the
' site's alarm-watch reader list. The flag is never stored here: reading it checks
' Site.AlarmWatch.Readers, and setting it edits that list. So the value always reflects changes
' made elsewhere, such as by AlarmWatchReadersViewModel.SelectAll.
Imports System.ComponentModel

Class AlarmWatchAssignmentViewModel
    Inherits ViewModelBase

    Private _reader As Reader
    Private _site As Site
    Private _email As String
    ''' <summary>
    ''' Shared, so every instance reuses one event-args object for its IsInAlarmWatch notifications.
    ''' </summary>
    Private Shared IsInAlarmWatchPropertyChangedEventArgs As New PropertyChangedEventArgs("IsInAlarmWatch")

    Public Property Reader() As Reader
        Get
            Return _reader
        End Get
        Set(ByVal Value As Reader)
            _reader = Value
        End Set
    End Property

    Public Property Site() As Site
        Get
            Return _site
        End Get
        Set(ByVal Value As Site)
            _site = Value
        End Set
    End Property

    Public Property IsInAlarmWatch() As Boolean
        Get
            ' False when either side is missing, so a half-built assignment shows unchecked.
            If Site Is Nothing OrElse Reader Is Nothing Then Return False
            Return Site.AlarmWatch.Readers.Contains(Reader)
        End Get
        Set(ByVal value As Boolean)
            If Site IsNot Nothing AndAlso Reader IsNot Nothing Then

                If value = True Then
                    ' The Contains check keeps the reader from being added twice, so one Remove on
                    ' uncheck takes it out of the list.
                    If Not Site.AlarmWatch.Readers.Contains(Reader) Then
                        Site.AlarmWatch.Readers.Add(Reader)
                    End If

                Else
                    Site.AlarmWatch.Readers.Remove(Reader)
                End If

                ' Raised on every set, even when the list did not change. It is not raised when
                ' Site or Reader is Nothing.
                RaisePropertyChangedEvent(Me, IsInAlarmWatchPropertyChangedEventArgs)
            End If
        End Set
    End Property


    Public Sub New(ByVal site As Site, ByVal reader As Reader)
        Me.Site = site
        Me.Reader = reader
    End Sub

    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Dim isValid As Boolean = True

        Return isValid
    End Function

End Class
