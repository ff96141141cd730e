Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace HelperClasses
''' <summary>
''' An ObservableCollection that may be changed from any thread: its change notifications are
''' raised through MTDispatchHelper, so bound views receive them on the dispatcher's thread.
''' </summary>
Public Class MTObservableCollection(Of T)
    Inherits ObservableCollection(Of T)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal collection As IEnumerable(Of T))
        MyBase.New(collection)
    End Sub

    Protected Overrides Sub OnCollectionChanged(ByVal e As NotifyCollectionChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub() MyBase.OnCollectionChanged(e))
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub() MyBase.OnPropertyChanged(e))
    End Sub

End Class
End Namespace
