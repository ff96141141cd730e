Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

''' <summary>
''' Draws the template editor's grid over the adorned element: a thin line every
''' GridIntervalValue units across and down. The same interval is the step that Snap to grid
''' rounds positions and sizes to.
''' </summary>
Public Class GridAdorner
    Inherits Adorner

    ''' <summary>
    ''' Distance between two grid lines, in the editor's units.
    ''' </summary>
    Public Const GridIntervalValue As Double = 10.0

    Private Shared ReadOnly GridPen As Pen = CreateGridPen()

    Public Sub New(adornedElement As UIElement)
        MyBase.New(adornedElement)
        IsHitTestVisible = False
    End Sub

    Private Shared Function CreateGridPen() As Pen
        Dim gridLine As New Pen(New SolidColorBrush(Color.FromArgb(80, 128, 128, 128)), 0.5)
        gridLine.Freeze()
        Return gridLine
    End Function

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        Dim size = AdornedElement.RenderSize
        Dim x As Double = GridIntervalValue
        While x < size.Width
            drawingContext.DrawLine(GridPen, New Point(x, 0), New Point(x, size.Height))
            x += GridIntervalValue
        End While
        Dim y As Double = GridIntervalValue
        While y < size.Height
            drawingContext.DrawLine(GridPen, New Point(0, y), New Point(size.Width, y))
            y += GridIntervalValue
        End While
    End Sub

End Class
