' Carries the values passed along by the move and resize events that ThumbGroup raises. Each class
' copies its constructor arguments straight into backing fields, and the public setters let a
' handler overwrite them later. Nothing is checked or clamped: changes can be zero, negative or
' fractional, and a null element is stored as given.
Imports System.Windows

Public Class MoveEventArgs
    Inherits EventArgs

    Private _horizontalChange As Double
    Private _verticalChange As Double
    ''' <summary>
    ''' Holds a reference to the element given by the raiser. Assigning a reference type stores the
    ''' same object, not a copy.
    ''' </summary>
    Private _originalItemMoved As FrameworkElement

    'horizontal change.
    Public Property HorizontalChange() As Double
        Get
            Return _horizontalChange
        End Get
        Set(value As Double)
            _horizontalChange = value
        End Set
    End Property

    'vertical change.
    Public Property VerticalChange() As Double
        Get
            Return _verticalChange
        End Get
        Set(value As Double)
            _verticalChange = value
        End Set
    End Property

    'originall item moved.
    Public Property OriginalItemMoved() As FrameworkElement
        Get
            Return _originalItemMoved
        End Get
        Set(value As FrameworkElement)
            _originalItemMoved = value
        End Set
    End Property

    'constructor.
    Public Sub New(horizontalChange As Double, verticalChange As Double, originalItemMoved As FrameworkElement)
        ' Assigns the fields directly rather than through the properties. The effect is the same,
        ' since the setters do nothing more.
        _horizontalChange = horizontalChange
        _verticalChange = verticalChange
        _originalItemMoved = originalItemMoved
    End Sub
End Class

Public Class ResizeEventArgs
    Inherits EventArgs

    Private _horizontalChange As Double
    Private _verticalChange As Double
    ''' <summary>
    ''' The alignment pair travels with the size change unchanged, and its meaning is left to the
    ''' handlers of ThumbGroup.Resize.
    ''' </summary>
    Private _horizontalAlignment As HorizontalAlignment
    Private _verticalAlignment As VerticalAlignment

    ' horizontal change.
    Public Property HorizontalChange() As Double
        Get
            Return _horizontalChange
        End Get
        Set(value As Double)
            _horizontalChange = value
        End Set
    End Property

    ' vertical change.
    Public Property VerticalChange() As Double
        Get
            Return _verticalChange
        End Get
        Set(value As Double)
            _verticalChange = value
        End Set
    End Property

    'horizonatal align.
    Public Property HorizontalAlignment() As HorizontalAlignment
        Get
            Return _horizontalAlignment
        End Get
        Set(value As HorizontalAlignment)
            _horizontalAlignment = value
        End Set
    End Property

    ' vertial align.
    Public Property VerticalAlignment() As VerticalAlignment
        Get
            Return _verticalAlignment
        End Get
        Set(value As VerticalAlignment)
            _verticalAlignment = value
        End Set
    End Property

    ' constructor.
    Public Sub New(horizontalChange As Double, ByVal verticalChange As Double, horizontalAlign As HorizontalAlignment,
        verticalAlign As VerticalAlignment)
        ' The parameters horizontalAlign and verticalAlign are named differently from the
        ' properties, but they land in the matching fields in the same order.
        _horizontalChange = horizontalChange
        _verticalChange = verticalChange
        _horizontalAlignment = horizontalAlign
        _verticalAlignment = verticalAlign
    End Sub
End Class
