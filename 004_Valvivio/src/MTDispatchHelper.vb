Imports System.Windows.Threading

''' <summary>
''' Runs notifications on the user interface thread. The client hands over its dispatcher at start
''' with Initialize; without one (services, tests) the work runs at once on the calling thread.
''' </summary>
Public NotInheritable Class MTDispatchHelper

    Private Shared _dispatcher As Dispatcher

    Public Shared Sub Initialize(ByVal dispatcher As Dispatcher)
        _dispatcher = dispatcher
    End Sub

    ''' <summary>
    ''' Queues the action on the dispatcher's thread when called from another thread; on that
    ''' thread, or when there is no dispatcher, the action runs at once.
    ''' </summary>
    Public Shared Sub BeginInvoke(ByVal action As Action)
        Dim dispatcher As Dispatcher = _dispatcher

        If dispatcher Is Nothing OrElse dispatcher.HasShutdownStarted OrElse dispatcher.CheckAccess() Then
            action()
        Else
            dispatcher.BeginInvoke(action)
        End If
    End Sub

End Class
