Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Used within map items to move placable map items
''' </summary>
''' <remarks></remarks>
Public Class MoveInkThumb
    Inherits ValvivioMapThumb

    ''' <summary>
    ''' The group handlers added here stay attached until DetachGroupedThumbs runs, so until then
    ''' this thumb reacts to every ThumbGroup.Move and ThumbGroup.DetachGroupedThumbs.
    ''' </summary>
    Public Sub New()
        Cursor = Cursors.SizeAll

        ' Hook up event handlers
        ' this Thumb
        AddHandler DragDelta, AddressOf MoveThumb_DragDelta

        ' Delegate events
        AddHandler ThumbGroup.Move, AddressOf GroupThumbMove

        AddHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs

    End Sub

    ''' <summary>
    ''' Called when a some event on any thumb in the thumb group occured
    ''' </summary>
    Private Sub GroupThumbMove(ByVal e As MoveEventArgs)
        ' originalItemMoved is passed on so that Move corrects the delta by the rotation of the
        ' item being dragged, not by this thumb's own item.
        Me.Move(e.HorizontalChange, e.VerticalChange, e.OriginalItemMoved)

    End Sub

    ''' <summary>
    ''' called when an the item controlled is continually moved
    ''' </summary>
    Private Sub MoveThumb_DragDelta(ByVal sender As Object, ByVal e As DragDeltaEventArgs)
        ' The item is not moved here. Move is reached only through the ThumbGroup.Move
        ' subscription, so the dragged item takes the same path as the other grouped items.
        ThumbGroup.RaiseMove(e.HorizontalChange, e.VerticalChange, TryCast(DataContext, FrameworkElement))
        ' Marking the event handled stops DragDelta from routing on to parent elements.
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Provides the ability to move any mapItem that has changed there orignal location
    ''' </summary>
    ''' <param name="horizontalChange"></param>
    ''' <param name="verticalChange"></param>
    ''' <param name="originalItemMoved"></param>
    ''' <remarks>Move map item </remarks>
    Private Sub Move(ByVal horizontalChange As Double, ByVal verticalChange As Double, ByVal originalItemMoved As FrameworkElement)

        Dim item As FrameworkElement = TryCast(DataContext, FrameworkElement)
        If Not item Is Nothing Then
            ' Precondition: DataContext is a PlaceableMapItem whose SelectedItem is Nothing or an
            ' Ink.Stroke. For any other value this cast throws.
            Dim stroke As Windows.Ink.Stroke = DirectCast(TryCast(item, PlaceableMapItem).SelectedItem, Ink.Stroke)
            ' Every grouped item gets the same delta, corrected by the rotation of
            ' originalItemMoved.
            Dim newPoint = New Point(horizontalChange, verticalChange)

            'Adjust for the item's rotation angle
            newPoint = ValvivioMapThumb.CorrectXYRotation(originalItemMoved, newPoint)

            ' Snapping has two steps. First the stroke's top-left is put on the nearest grid
            ' point, then the drag delta is rounded to whole grid intervals. A GridIntervalValue
            ' of zero makes every snapped value NaN.
            If SnapToGrid Then
                If stroke IsNot Nothing Then
                    'Get the origin point based on the left margin and top margin
                    Dim origin = New Point(Canvas.GetLeft(item), Canvas.GetTop(item))

                    ' Step 1: Adjust the translatePoint to start at stroke TopLeft
                    Dim bounds As Rect = stroke.GetBounds()
                    ' For example, with interval 10 a top-left of (23, 47) snaps to (20, 50),
                    ' which gives a delta of (-3, +3).
                    Dim translatePoint = New Point(bounds.TopLeft.X, bounds.TopLeft.Y)

                    ' Step 2: Align that to grid (round to nearest grid)
                    Dim correctedPoint = New Point(Math.Round(translatePoint.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue, Math.Round(translatePoint.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)

                    ' Calculate distance
                    Dim delta = Point.Subtract(correctedPoint, translatePoint)

                    ' Move client and selectedStroke
                    Dim transform1 As New Windows.Media.Matrix()
                    transform1.Translate(delta.X, delta.Y)

                    ' Do  move ink for the selected ink now
                    stroke.Transform(transform1, False)
                    ' The item is shifted by the same delta as the stroke, so the stroke keeps its
                    ' offset inside the item.
                    Canvas.SetLeft(item, Canvas.GetLeft(item) + delta.X)
                    Canvas.SetTop(item, Canvas.GetTop(item) + delta.Y)
                End If

                ' Align delta to Grid
                newPoint.X = Math.Round(newPoint.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                ' Each call rounds only its own delta. With interval 10, 4 becomes 0 and 16
                ' becomes 20. Math.Round sends halves to even, so 5 gives 0 and 15 gives 20.
                newPoint.Y = Math.Round(newPoint.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            End If

            ' Translate it
            Dim transform As Windows.Media.Matrix = New Windows.Media.Matrix()

            'Set new Left and Top
            Canvas.SetLeft(item, Canvas.GetLeft(item) + newPoint.X)
            Canvas.SetTop(item, Canvas.GetTop(item) + newPoint.Y)

            ' GetType() Is matches PlaceableMapItem exactly, so for a subclass the item moves here
            ' but its stroke is not translated.
            If item.[GetType]() Is GetType(PlaceableMapItem) And TryCast(item, PlaceableMapItem).SelectedItem IsNot Nothing Then

                transform.Translate(newPoint.X, newPoint.Y)
                ' False leaves the stylus tip shape unchanged. Only the point positions move.
                stroke.Transform(transform, False)
            End If

        End If

    End Sub

    ''' <summary>
    ''' This follows the same steps as the instance Move, but corrects the rotation against item
    ''' itself. ResizeInkThumb calls it with zero changes to put the stroke's top-left on the grid
    ''' before a snapped resize.
    ''' </summary>
    Public Shared Sub Move(ByVal item As FrameworkElement, ByVal horizontalChange As Double, ByVal verticalChange As Double, snapToGrid As Boolean)

        If (item IsNot Nothing) Then
            Dim stroke As Windows.Ink.Stroke = DirectCast(TryCast(item, PlaceableMapItem).SelectedItem, Ink.Stroke)
            Dim newPoint = New Point(horizontalChange, verticalChange)

            'Adjust for the item's rotation angle
            newPoint = ValvivioMapThumb.CorrectXYRotation(item, newPoint)

            If snapToGrid Then
                If stroke IsNot Nothing Then
                    'Get the origin point based on the left margin and top margin
                    Dim origin = New Point(Canvas.GetLeft(item), Canvas.GetTop(item))

                    ' Step 1: Adjust the translatePoint to start at stroke TopLeft
                    Dim bounds As Rect = stroke.GetBounds()
                    Dim translatePoint = New Point(bounds.TopLeft.X, bounds.TopLeft.Y)

                    ' Step 2: Align that to grid (round to nearest grid)
                    Dim correctedPoint = New Point(Math.Round(translatePoint.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue, Math.Round(translatePoint.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)

                    ' Calculate distance
                    Dim delta = Point.Subtract(correctedPoint, translatePoint)

                    ' Move client and selectedStroke
                    Dim transform1 As New Windows.Media.Matrix()
                    transform1.Translate(delta.X, delta.Y)

                    ' Do  move ink for the selected ink now
                    stroke.Transform(transform1, False)
                    Canvas.SetLeft(item, Canvas.GetLeft(item) + delta.X)
                    Canvas.SetTop(item, Canvas.GetTop(item) + delta.Y)
                End If

                ' Align delta to Grid
                newPoint.X = Math.Round(newPoint.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                newPoint.Y = Math.Round(newPoint.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            End If

            ' Translate it
            Dim transform As Windows.Media.Matrix = New Windows.Media.Matrix()

            'Set new Left and Top
            Canvas.SetLeft(item, Canvas.GetLeft(item) + newPoint.X)
            Canvas.SetTop(item, Canvas.GetTop(item) + newPoint.Y)

            If item.[GetType]() Is GetType(PlaceableMapItem) And TryCast(item, PlaceableMapItem).SelectedItem IsNot Nothing Then

                transform.Translate(newPoint.X, newPoint.Y)
                stroke.Transform(transform, False)
            End If

        End If

    End Sub

    ''' <summary>
    ''' This moves a lone stroke with no item. When snapping, the bounds' top-left is aligned to the
    ''' grid first, then the change is rounded to whole intervals. For example, with interval 10, a
    ''' top-left of (12, 8) and a change of (16, 3), the stroke ends at (40, 10).
    ''' </summary>
    Public Shared Sub MoveStroke(ByVal element As Windows.Ink.Stroke, ByVal horizontalChange As Double, ByVal verticleChange As Double, ByVal snapToGrid As Boolean)

        ' Determine the distance the element moved and move the client and element accordingly

        Dim bounds As Rect = element.GetBounds()
        Dim newPoint = New Point(horizontalChange, verticleChange)

        If snapToGrid Then

            If element IsNot Nothing Then

                ' Adjust the translatePoint to start at ink origin
                Dim translatePoint = New Point(bounds.TopLeft.X, bounds.TopLeft.Y)

                ' Align that to grid (round to nearest grid)
                Dim correctedPoint = New Point(Math.Round(translatePoint.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue, Math.Round(translatePoint.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)

                ' Calculate distance
                Dim delta = Point.Subtract(correctedPoint, translatePoint)

                ' Move client and selectedStroke
                Dim transform As New Windows.Media.Matrix()
                transform.Translate(delta.X, delta.Y)


                element.Transform(transform, False)



            End If

            ' Align delta to Grid
            newPoint.X = Math.Round(newPoint.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            newPoint.Y = Math.Round(newPoint.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
        End If

        ' Translate it
        Dim transform1 As Windows.Media.Matrix = New Windows.Media.Matrix()
        If element IsNot Nothing Then
            transform1.Translate(newPoint.X, newPoint.Y)
            element.Transform(transform1, False)
        End If


    End Sub

    ''' <summary>
    ''' Translates the stroke so its bounds' left edge lands on newTopLeftX, leaving Y as it is. A
    ''' left edge at 30 with newTopLeftX 50 moves the stroke 20 to the right.
    ''' </summary>
    Public Shared Sub MoveStrokeAlongX(ByVal element As Windows.Ink.Stroke, ByVal newTopLeftX As Double)
        ' Moves a stroke just along X
        Dim bounds As Rect = element.GetBounds()
        Dim horizontalChange As Double = newTopLeftX - bounds.TopLeft.X
        Dim verticalChange As Integer = 0
        Dim newPoint = New Point(horizontalChange, verticalChange)

        ' Translate it
        Dim transform1 As Windows.Media.Matrix = New Windows.Media.Matrix()
        If element IsNot Nothing Then
            transform1.Translate(newPoint.X, newPoint.Y)
            element.Transform(transform1, False)
        End If

    End Sub

    ''' <summary>
    ''' Translates the stroke so its bounds' top edge lands on newTopLeftY, leaving X as it is.
    ''' </summary>
    Public Shared Sub MoveStrokeAlongY(ByVal element As Windows.Ink.Stroke, ByVal newTopLeftY As Double)
        ' Moves a stroke just along Y
        Dim bounds As Rect = element.GetBounds()
        Dim horizontalChange As Integer = 0
        Dim verticalChange As Double = newTopLeftY - bounds.TopLeft.Y
        Dim newPoint = New Point(horizontalChange, verticalChange)

        ' Translate it
        Dim transform1 As Windows.Media.Matrix = New Windows.Media.Matrix()
        If element IsNot Nothing Then
            transform1.Translate(newPoint.X, newPoint.Y)
            element.Transform(transform1, False)
        End If

    End Sub

    ''' <summary>
    ''' Removes both group handlers, this one included. The DragDelta handler added in the
    ''' constructor stays attached.
    ''' </summary>
    Private Sub DetachGroupedThumbs()
        RemoveHandler ThumbGroup.Move, AddressOf GroupThumbMove

        RemoveHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

End Class
