' Keeps an undo stack and a redo stack of StateMomento records, each holding one or more
' PropertyStateMomento entries that name an object, its parent, property names and old and new
' values. Add pushes a record and empties the redo stack. Undo and Redo move the top record from
' one stack to the other and hand it to the delegate given to the constructor, which does the
' actual reverting or reapplying. CanUndo and CanRedo come from the stack counts; Add, Undo and
' Redo raise PropertyChanged for one of them only when its value flips, while Clear raises both.
Imports System.ComponentModel
Public Class StateManager : Implements INotifyPropertyChanged
    ''' <summary>
    ''' Undoer and ReDoer share a signature and receive the whole record, so the callee decides
    ''' whether to apply OriginalValues or NewValues; the manager never applies stored values
    ''' itself.
    ''' </summary>
    Public Delegate Sub Undoer(e As StateMomentoEventArgs)
    Public Delegate Sub ReDoer(e As StateMomentoEventArgs)
    Private _undoHistory As Stack(Of StateMomento)
    Private _redoHistory As Stack(Of StateMomento)
    Private undoMethod As Undoer
    Private redoMethod As ReDoer
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' These event args are reused for every notification, and their names must match the CanUndo
    ''' and CanRedo properties for bindings to refresh.
    ''' </summary>
    Private CanUndoChangedEventArgs As New PropertyChangedEventArgs("CanUndo")
    Private CanRedoChangedEventArgs As New PropertyChangedEventArgs("CanRedo")
    ''' <summary>
    ''' Copies of the stack; Stack enumerates most recent first, so index 0 is the record the next
    ''' Undo would take, and changing the list leaves the history untouched.
    ''' </summary>
    Friend ReadOnly Property UndoItems As List(Of StateMomento)
        Get
            Return _undoHistory.ToList()
        End Get
    End Property
    Friend ReadOnly Property RedoItems As List(Of StateMomento)
        Get
            Return _redoHistory.ToList()
        End Get
    End Property
    Public ReadOnly Property CanUndo As Boolean
        Get
            Return _undoHistory.Count > 0
        End Get
    End Property
    Public ReadOnly Property CanRedo As Boolean
        Get
            Return _redoHistory.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Either delegate may be Nothing, in which case Undo or Redo still moves records between
    ''' stacks but calls nothing.
    ''' </summary>
    Public Sub New(undoer As Undoer, redoer As ReDoer)
        undoMethod = undoer
        redoMethod = redoer
        _undoHistory = New Stack(Of StateMomento)
        _redoHistory = New Stack(Of StateMomento)
    End Sub
    ''' <summary>
    ''' Wraps a single PropertyStateMomento in a one-entry StateMomento; the arrays are stored as
    ''' given, with no length check.
    ''' </summary>
    Public Sub Add(item As Object, parent As Object, propertyNames() As String, originalValues() As Object, newValues() As Object)
        Dim previousUndoCount = _undoHistory.Count > 0, previousReDoCount = _redoHistory.Count > 0   'Cache whether value is true previously so that known when to raise update event
        ' A new change drops the undone steps: after two Undo calls and then Add, both redo
        ' entries are gone and CanRedo goes from True to False.
        _redoHistory.Clear()
        _undoHistory.Push(New StateMomento({New PropertyStateMomento(item, parent, propertyNames, originalValues, newValues)}))          'Now add state
        If previousReDoCount Then
            RaisePropertyChanged(CanRedoChangedEventArgs)
        End If
        If Not previousUndoCount Then
            RaisePropertyChanged(CanUndoChangedEventArgs)
        End If
    End Sub
    ''' <summary>
    ''' Groups several property changes into one record, so a single Undo or Redo passes them all to
    ''' the delegate together.
    ''' </summary>
    Public Sub Add(states() As PropertyStateMomento)
        Dim previousUndoCount = _undoHistory.Count > 0, previousReDoCount = _redoHistory.Count > 0   'Cache whether value is true previously so that known when to raise update event
        _redoHistory.Clear()
        _undoHistory.Push(New StateMomento(states))          'Now add state
        If previousReDoCount Then
            RaisePropertyChanged(CanRedoChangedEventArgs)
        End If
        If Not previousUndoCount Then
            RaisePropertyChanged(CanUndoChangedEventArgs)
        End If
    End Sub
    Public Sub Undo()
        'Undo Logic
        If _undoHistory.Count > 0 Then
            ' The record moves to the redo stack before the delegate runs, so a callback reading
            ' CanRedo or RedoItems already sees it there.
            Dim nextState As StateMomento = _undoHistory.Pop(), redoValue = (_redoHistory.Count > 0)      'Cache whether value was true previously
            _redoHistory.Push(nextState)
            If Not nextState Is Nothing AndAlso Not undoMethod Is Nothing Then
                undoMethod.Invoke(New StateMomentoEventArgs(nextState))
            End If
            ' With one undo entry and an empty redo stack, Undo leaves counts 0 and 1, so CanUndo
            ' (True to False) and CanRedo (False to True) are both raised.
            If _undoHistory.Count = 0 Then RaisePropertyChanged(CanUndoChangedEventArgs)
            If Not redoValue Then RaisePropertyChanged(CanRedoChangedEventArgs)      'Notify bindings the redo should now be true (if only press undo once then should set redo to true)
        End If
    End Sub
    Public Sub Redo()
        'Redo Logic
        If _redoHistory.Count > 0 Then
            ' Mirror of Undo: the same StateMomento instance returns to the undo stack, so
            ' repeated Undo and Redo calls cycle one record rather than building new ones.
            Dim nextState As StateMomento = _redoHistory.Pop(), undoValue = (_undoHistory.Count > 0)       'Cache whether value was true previously
            _undoHistory.Push(nextState)
            If Not nextState Is Nothing AndAlso Not redoMethod Is Nothing Then
                redoMethod.Invoke(New StateMomentoEventArgs(nextState))
            End If
            If _redoHistory.Count = 0 Then RaisePropertyChanged(CanRedoChangedEventArgs)
            If Not undoValue Then RaisePropertyChanged(CanUndoChangedEventArgs)     'Notify bindings the undo now be true (if only press redo one then should set undo to true)
        End If
    End Sub
    ''' <summary>
    ''' Both notifications are raised even if the stacks were already empty, so bindings always
    ''' re-read after a reset.
    ''' </summary>
    Public Sub Clear()
        _undoHistory.Clear()
        _redoHistory.Clear()
        RaisePropertyChanged(CanRedoChangedEventArgs)
        RaisePropertyChanged(CanUndoChangedEventArgs)
    End Sub
    Protected Sub RaisePropertyChanged(e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub
End Class
Public Class StateMomento
    Private _propertyStates() As PropertyStateMomento
    Public ReadOnly Property PropertyStates As PropertyStateMomento()
        Get
            Return _propertyStates
        End Get
    End Property
    Public Sub New(states As PropertyStateMomento())
        _propertyStates = states
    End Sub
End Class
''' <summary>
''' One change record: the affected object, its parent, and arrays of property names with their
''' values before and after; only ObjectEffected can be reassigned after construction.
''' </summary>
Public Class PropertyStateMomento
    Private _objectEffected As Object, _parent As Object, _propertyNames() As String, _originalValues() As Object, _newValues() As Object
    ReadOnly Property PropertyNames As String()
        Get
            Return _propertyNames
        End Get
    End Property
    ReadOnly Property OriginalValues As Object()
        Get
            Return _originalValues
        End Get
    End Property
    ReadOnly Property NewValues As Object()
        Get
            Return _newValues
        End Get
    End Property
    Property ObjectEffected As Object
        Get
            Return _objectEffected
        End Get
        Set(value As Object)
            _objectEffected = value
        End Set
    End Property
    ReadOnly Property Parent As Object
        Get
            Return _parent
        End Get
    End Property
    Public Sub New(objectEffected As Object, parent As Object, propertyNames() As String, originalValues() As Object, newValues() As Object)
        _objectEffected = objectEffected
        _parent = parent
        _propertyNames = propertyNames
        _originalValues = originalValues
        _newValues = newValues
    End Sub
End Class
''' <summary>
''' Carries the StateMomento handed to the Undoer and ReDoer delegates.
''' </summary>
Public Class StateMomentoEventArgs : Inherits EventArgs
    Private _StateMomento As StateMomento
    Public Property StateMomento As StateMomento
        Get
            Return _StateMomento
        End Get
        Set(value As StateMomento)
            _StateMomento = value
        End Set
    End Property
    Public Sub New(stateInfo As StateMomento)
        StateMomento = stateInfo
    End Sub
End Class
