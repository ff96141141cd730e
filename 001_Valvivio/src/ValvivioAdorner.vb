' Overlays a single control on an adorned element by wrapping it in a ContentPresenter that serves
' as the adorner's only visual child. Measure and arrange size that child to the adorned element's
' rendered size. SetLayer attaches the adorner to a layer and remembers that layer, and
' RemoveLayer later uses it to detach the adorner.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Public Class ValvivioAdorner
    Inherits Adorner

    ''' <summary>
    ''' Stays Nothing when the constructor receives no control, and the child count and layout
    ''' overrides then behave as if the adorner were empty.
    ''' </summary>
    Private ReadOnly cp As ContentPresenter
    Private Property al As AdornerLayer

    Public Sub New(adornedElement As UIElement, adorningElement As Control)
        MyBase.New(adornedElement)
        If adorningElement IsNot Nothing Then
            cp = New ContentPresenter()
            cp.Content = adorningElement
            AddVisualChild(cp)
        End If
    End Sub

    Protected Overrides ReadOnly Property VisualChildrenCount As Integer
        Get
            If cp IsNot Nothing Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property

    Protected Overrides Function GetVisualChild(index As Integer) As Visual
        If index = 0 AndAlso cp IsNot Nothing Then
            Return cp
        End If
        Return MyBase.GetVisualChild(index)
    End Function

    Protected Overrides Function MeasureOverride(constraint As Size) As Size
        If cp IsNot Nothing Then
            ' Measures against the adorned element's RenderSize rather than the constraint, so the
            ' overlay matches the element's current size.
            cp.Measure(Me.AdornedElement.RenderSize)
        End If
        Return Me.AdornedElement.RenderSize
    End Function

    Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
        If cp IsNot Nothing Then
            cp.Arrange(New Rect(finalSize))
        End If
        Return finalSize
    End Function

    ''' <summary>
    ''' Must be called before RemoveLayer has any effect, because RemoveLayer only acts on the layer
    ''' stored here.
    ''' </summary>
    Public Sub SetLayer(layer As AdornerLayer)
        al = layer
        al.Add(Me)
    End Sub

    Public Sub RemoveLayer()
        ' Clearing the stored layer afterward makes a second call a no-op.
        If Not al Is Nothing Then
            al.Remove(Me)
            RemoveVisualChild(cp)
            al = Nothing
        End If
    End Sub
End Class
