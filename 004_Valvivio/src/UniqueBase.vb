Imports System.ComponentModel

''' <summary>
''' Base of the business objects identified by the Guid ID of their row. They announce property
''' changes through PropertyChanged, and two objects are equal when their IDs are.
''' </summary>
Public MustInherit Class UniqueBase
    Inherits Base
    Implements INotifyPropertyChanged

    Protected Shared ReadOnly IsNewEventArgs As New PropertyChangedEventArgs("IsNew")
    Protected Shared ReadOnly WasModifiedEventArgs As New PropertyChangedEventArgs("WasModified")
    Protected Shared ReadOnly LastRefreshedEventArgs As New PropertyChangedEventArgs("LastRefreshed")

    Private _lastRefreshed As Date

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Object)
        MyBase.New(row, parent)
    End Sub

#Region "Properties"

    ''' <summary>
    ''' When the object was last reloaded. Setting it raises PropertyChanged for LastRefreshed,
    ''' which listeners tell apart from edits.
    ''' </summary>
    Public Property LastRefreshed() As Date
        Get
            Return _lastRefreshed
        End Get
        Protected Friend Set(ByVal value As Date)
            _lastRefreshed = value
            OnPropertyChanged(LastRefreshedEventArgs)
        End Set
    End Property

#End Region

#Region "Change Notification"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged on the dispatcher's thread, see MTDispatchHelper.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(IsNewEventArgs)
        OnPropertyChanged(WasModifiedEventArgs)
    End Sub

#End Region

#Region "Equality"

    Public Overrides Function Equals(ByVal other As Base) As Boolean
        Return other IsNot Nothing AndAlso ID.Equals(other.ID)
    End Function

    Public Overrides Function Equals(ByVal other As Guid) As Boolean
        Return ID.Equals(other)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode
    End Function

#End Region

End Class
