''' <summary>
''' Marks an input as invalid the way WPF's validation does: a red frame around the element, kept
''' in the element's adorner layer until removed.
''' </summary>
Public Class InvalidAdorner
    Inherits Adorner

    Private Shared ReadOnly _pen As New Pen(Brushes.Red, 1)

    Public Sub New(ByVal adornedElement As UIElement)
        MyBase.New(adornedElement)
        IsHitTestVisible = False
    End Sub

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        drawingContext.DrawRectangle(Nothing, _pen, New Rect(AdornedElement.RenderSize))
    End Sub

End Class

''' <summary>
''' A virtualizing stack panel that can scroll an item into view by index, so the item's container
''' is generated before it is asked for.
''' </summary>
Public Class MyVirtualizingStackPanel
    Inherits VirtualizingStackPanel

    Public Sub BringIntoView(ByVal index As Integer)
        BringIndexIntoView(index)
    End Sub

End Class
