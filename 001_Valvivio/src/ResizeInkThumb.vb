Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Media

''' <summary>
''' resizes ink client.
''' </summary>
''' <remarks></remarks>
Public Class ResizeInkThumb
    Inherits ValvivioMapThumb

    ''' <summary>
    ''' Group handlers stay attached until DetachGroupedThumbs runs. DragDelta is wired through the
    ''' Handles clause below.
    ''' </summary>
    Public Sub New()

        ' internal Delegate events
        AddHandler ThumbGroup.Resize, AddressOf GroupThumbResize
        AddHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs

    End Sub

    ''' <summary>
    ''' called when a the item in the group is resized 
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub GroupThumbResize(ByVal e As ResizeEventArgs)

        Resize(e.HorizontalChange, e.VerticalChange, e.HorizontalAlignment, e.VerticalAlignment)
    End Sub

    ''' <summary>
    ''' called when resizing an item
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ResizeThumb_DragDelta(ByVal sender As Object, ByVal e As DragDeltaEventArgs) Handles Me.DragDelta
        ' This thumb's HorizontalAlignment and VerticalAlignment mark the edge or corner it sits
        ' on. They travel with the event so that Resize can match the thumb that was dragged.
        ThumbGroup.RaiseResize(e.HorizontalChange, e.VerticalChange, HorizontalAlignment, VerticalAlignment)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Used to resize the current ink Stroke
    ''' </summary>
    ''' <param name="deltaWidth"></param>
    ''' <param name="deltaHeight"></param>
    ''' <param name="halign"></param>
    ''' <param name="valign"></param>
    ''' <remarks></remarks>
    Private Sub Resize(ByVal deltaWidth As Double, ByVal deltaHeight As Double, ByVal halign As HorizontalAlignment, ByVal valign As VerticalAlignment)
        ' Resize runs on every subscribed thumb, but only a thumb whose own alignments equal the
        ' raised pair acts. Any other thumb returns without changing anything.
        Dim anchorY As Double
        Dim anchorX As Double

        'Eliminate if statement that handles any objects that doesnt have same horizonal alignment
        If VerticalAlignment = valign And HorizontalAlignment = halign Then

            Dim item As FrameworkElement = TryCast(DataContext, FrameworkElement)

            If Not item Is Nothing Then
                If SnapToGrid Then
                    ' Aligns the item and the stroke's top-left to the grid before the size change
                    ' is worked out.
                    MoveInkThumb.Move(item, 0, 0, SnapToGrid)
                End If

                Dim dragdeltavertical As Double = 0
                Dim dragdeltahorizontal As Double = 0
                Dim newHeight As Double

                'Figures out the rotation angle to resize
                Dim rotationAngle As Double = ValvivioMapThumb.RetrieveRotationAngle(item)
                ' rotationAngle goes into Math.Sin and Math.Cos, so it must be in radians.
                ' rotationPoint is relative to the item size, with values from 0 to 1.
                Dim rotationPoint As Point = item.RenderTransformOrigin

                'Figures out the asortment of combinations

                Select Case valign
                    ' dragdelta values hold how much the size shrinks: positive shrinks, negative
                    ' grows. Bottom and Right negate the drag change. The Min keeps the size at or
                    ' above MinHeight. For example, with ActualHeight 100 and MinHeight 20,
                    ' dragging the bottom up by 90 gives 90, which is clamped to 80, leaving a
                    ' height of 20.
                    Case VerticalAlignment.Bottom
                        dragdeltavertical = Math.Min(-deltaHeight, item.ActualHeight - (If(Double.IsInfinity(item.MinHeight), 0, item.MinHeight)))
                        Exit Select
                    Case VerticalAlignment.Top
                        dragdeltavertical = Math.Min(deltaHeight, item.ActualHeight - (If(Double.IsInfinity(item.MinHeight), 0, item.MinHeight)))
                        Exit Select
                End Select

                ' Center and Stretch leave this delta at zero, so an edge thumb changes only one
                ' dimension.
                Select Case halign
                    Case HorizontalAlignment.Left
                        dragdeltahorizontal = Math.Min(deltaWidth, item.ActualWidth - (If(Double.IsInfinity(item.MinWidth), 0, item.MinWidth)))
                        Exit Select
                    Case HorizontalAlignment.Right
                        dragdeltahorizontal = Math.Min(-deltaWidth, item.ActualWidth - (If(Double.IsInfinity(item.MinWidth), 0, item.MinWidth)))
                        Exit Select

                End Select

                'Modify to snap to grid
                If SnapToGrid Then
                    ' Rounding runs after the MinWidth/MinHeight clamp, so the rounded values are
                    ' clamped again to keep the size at or above the minimum.
                    dragdeltahorizontal = Math.Round(dragdeltahorizontal / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                    dragdeltavertical = Math.Round(dragdeltavertical / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                    dragdeltahorizontal = Math.Min(dragdeltahorizontal, item.ActualWidth - (If(Double.IsInfinity(item.MinWidth), 0, item.MinWidth)))
                    dragdeltavertical = Math.Min(dragdeltavertical, item.ActualHeight - (If(Double.IsInfinity(item.MinHeight), 0, item.MinHeight)))
                End If

                ' ActualWidth and ActualHeight do not change until the next layout pass, so every
                ' step in this call works from the size before the resize.
                Dim previousWidth As Double = item.ActualWidth - dragdeltahorizontal
                newHeight = item.ActualHeight - dragdeltavertical

                ' The stroke is scaled only when item is exactly PlaceableMapItem and SelectedItem
                ' is exactly Ink.Stroke.
                If item.[GetType]() Is GetType(PlaceableMapItem) Then
                    If TryCast(item, PlaceableMapItem).SelectedItem IsNot Nothing Then
                        If TryCast(item, PlaceableMapItem).SelectedItem.[GetType]() Is GetType(Ink.Stroke) Then
                            Dim stroke As Windows.Ink.Stroke = DirectCast(TryCast(item, PlaceableMapItem).SelectedItem, Ink.Stroke)
                            ' The factors are the new size over the current size. For example, a
                            ' width of 200 shrunk by 50 gives 150 / 200 = 0.75. The item must
                            ' already be laid out, because an ActualWidth or ActualHeight of zero
                            ' gives an infinite or NaN factor.
                            Dim xScaleFactor As Double = previousWidth / item.ActualWidth
                            Dim yScaleFactor As Double = newHeight / item.ActualHeight

                            ' The anchor is the stroke corner opposite the dragged one, and it
                            ' stays fixed while scaling. Bottom plus Left anchors at TopRight.
                            If valign <> VerticalAlignment.Stretch And valign <> VerticalAlignment.Center And halign <> HorizontalAlignment.Stretch And halign <> HorizontalAlignment.Center Then
                                'Is not stretched out in any direction
                                Select Case valign
                                    Case VerticalAlignment.Bottom
                                        Select Case halign
                                            Case HorizontalAlignment.Left
                                                anchorX = stroke.GetBounds().TopRight.X
                                                anchorY = stroke.GetBounds().TopRight.Y
                                            Case HorizontalAlignment.Right
                                                anchorX = stroke.GetBounds().TopLeft.X
                                                anchorY = stroke.GetBounds().TopLeft.Y
                                            Case HorizontalAlignment.Center
                                        End Select
                                    Case VerticalAlignment.Top
                                        Select Case halign
                                            Case HorizontalAlignment.Left
                                                anchorX = stroke.GetBounds().BottomRight.X
                                                anchorY = stroke.GetBounds().BottomRight.Y
                                            Case HorizontalAlignment.Right
                                                anchorX = stroke.GetBounds().BottomLeft.X
                                                anchorY = stroke.GetBounds().BottomLeft.Y
                                        End Select
                                    Case VerticalAlignment.Center
                                End Select
                            Else
                                'Vertically stretched
                                'OR Horizontally stretched
                                Select Case valign
                                    ' When one alignment is Stretch, the horizontal select below
                                    ' runs after this one. For Left or Right it overwrites the
                                    ' anchor chosen here.
                                    Case VerticalAlignment.Bottom
                                        anchorY = stroke.GetBounds().TopLeft.Y
                                        anchorX = stroke.GetBounds().TopLeft.X
                                    Case VerticalAlignment.Top
                                        anchorY = stroke.GetBounds().BottomLeft.Y
                                        anchorX = stroke.GetBounds().BottomLeft.X
                                End Select

                                Select Case halign
                                    Case HorizontalAlignment.Left
                                        anchorY = stroke.GetBounds().TopRight.Y
                                        anchorX = stroke.GetBounds().TopRight.X
                                    Case HorizontalAlignment.Right
                                        anchorY = stroke.GetBounds().TopLeft.Y
                                        anchorX = stroke.GetBounds().TopLeft.X
                                End Select
                            End If


                            Dim transformMatrix As New Matrix()
                            ' ScaleAt keeps the anchor fixed. With factor 0.75 and anchorX 100, a
                            ' point at x 180 moves to x 160.
                            transformMatrix.ScaleAt(xScaleFactor, yScaleFactor, anchorX, anchorY)

                            ' False keeps the stylus tip size, so the shape scales but the line
                            ' thickness does not.
                            stroke.Transform(transformMatrix, False)

                        End If
                    End If
                End If

                'Set to new mapitem.
                'Set left, top, bottom and center.
                Select Case valign

                    ' These offsets move Left/Top so the edge opposite the dragged one stays in
                    ' place on screen. The rotationPoint terms make up for the rotation centre
                    ' moving when the size changes, and they vanish at angle 0.
                    Case VerticalAlignment.Bottom
                        Dim deltaY As Double = rotationPoint.Y * dragdeltavertical * (1 - Math.Cos(-rotationAngle))
                        Dim deltaX As Double = -dragdeltavertical * rotationPoint.Y * Math.Sin(-rotationAngle)

                        'Adjust the current object's viewport
                        Canvas.SetTop(item, Canvas.GetTop(item) + deltaY)
                        Canvas.SetLeft(item, Canvas.GetLeft(item) + deltaX)

                        Exit Select
                    Case VerticalAlignment.Top
                        ' At angle 0 this reduces to deltaY = dragdeltavertical. Shrinking from
                        ' the top by 10 moves Top down by 10, while Bottom moves nothing.
                        Dim deltaY As Double = dragdeltavertical * Math.Cos(-rotationAngle) + rotationPoint.Y * dragdeltavertical * (1 - Math.Cos(-rotationAngle))
                        Dim deltaX As Double = dragdeltavertical * Math.Sin(-rotationAngle) - rotationPoint.Y * dragdeltavertical * Math.Sin(-rotationAngle)

                        'Adjust the current object's viewport
                        Canvas.SetTop(item, Canvas.GetTop(item) + deltaY)
                        Canvas.SetLeft(item, Canvas.GetLeft(item) + deltaX)

                        Exit Select

                End Select
                Select Case halign

                    Case HorizontalAlignment.Left
                        Dim deltaY As Double = dragdeltahorizontal * Math.Sin(rotationAngle) - rotationPoint.X * dragdeltahorizontal * Math.Sin(rotationAngle)
                        Dim deltaX As Double = dragdeltahorizontal * Math.Cos(rotationAngle) + rotationPoint.X * dragdeltahorizontal * (1 - Math.Cos(rotationAngle))

                        'Adjust the current object's viewport
                        Canvas.SetTop(item, Canvas.GetTop(item) + deltaY)
                        Canvas.SetLeft(item, Canvas.GetLeft(item) + deltaX)

                        Exit Select
                    Case HorizontalAlignment.Right
                        Dim deltaY As Double = -rotationPoint.X * dragdeltahorizontal * Math.Sin(rotationAngle)
                        Dim deltaX As Double = dragdeltahorizontal * rotationPoint.X * (1 - Math.Cos(rotationAngle))

                        'Adjust the current object's viewport
                        Canvas.SetTop(item, Canvas.GetTop(item) + deltaY)
                        Canvas.SetLeft(item, Canvas.GetLeft(item) + deltaX)

                        Exit Select
                End Select

                'Set the controls height and width to new values
                previousWidth = item.ActualWidth - dragdeltahorizontal
                newHeight = item.ActualHeight - dragdeltavertical

                ' Width and Height are set rather than ActualWidth and ActualHeight. An infinite
                ' computed size falls back to MinWidth or MinHeight, and Math.Max enforces the
                ' minimum.
                item.Width = Math.Max(If(Double.IsInfinity(item.MinWidth), 0, item.MinWidth), If(Double.IsInfinity(previousWidth), item.MinWidth, previousWidth))
                item.Height = Math.Max(If(Double.IsInfinity(item.MinHeight), 0, item.MinHeight), If(Double.IsInfinity(newHeight), item.MinHeight, newHeight))

            End If
        End If
    End Sub

    ''' <summary>
    ''' Scales about the bounds' top-left, so only the right and bottom edges move, and positive
    ''' deltas shrink the stroke. For example, a width of 100 with deltaWidth 20 gives a factor of
    ''' 0.8. Bounds with zero width or height give an infinite or NaN factor.
    ''' </summary>
    Public Shared Sub ResizeStroke(ByVal selectedStroke As Ink.Stroke, ByVal deltaWidth As Double, ByVal deltaHeight As Double)

        'Get current selectedStrokes bounds
        Dim bounds As Rect = selectedStroke.GetBounds()


        'Calculate the current height and width of the selected stroke
        Dim height = bounds.BottomLeft.Y - bounds.TopLeft.Y
        Dim width = bounds.TopRight.X - bounds.TopLeft.X

        'Calculate the new height and width of the selected stroke based on your x and y values
        Dim newWidth = width - deltaWidth
        Dim newHeight = height - deltaHeight

        'Calculate the percent the object has changed in reference to the original dimensions
        Dim xFactor = newWidth / width
        Dim yFactor = newHeight / height

        'Adjust the new stroke height based on what side is being adjusted
        Dim anchorX = bounds.TopLeft.X
        Dim anchorY = bounds.TopLeft.Y

        'Create the matrix to scale the current selectedStroke
        Dim transform As New Windows.Media.Matrix()
        transform.ScaleAt(xFactor, yFactor, anchorX, anchorY)

        'transform stroke to it's new size
        selectedStroke.Transform(transform, False)

    End Sub



    ''' <summary>
    ''' Used to resize an ink stroke 
    ''' </summary>
    ''' <param name="selectedStroke">current selectedStroke</param>
    ''' <param name="newRect">the new rect that represents the new size of the selectedStroke</param>
    ''' <remarks></remarks>
    Public Shared Sub ResizeStroke(ByVal selectedStroke As Ink.Stroke, ByVal newRect As Rect)

        'Get current selectedStrokes bounds
        Dim bounds As Rect = selectedStroke.GetBounds()

        'Calculate the current height and width of the selected stroke
        Dim height As Double = bounds.BottomLeft.Y - bounds.TopLeft.Y
        Dim width As Double = bounds.TopRight.X - bounds.TopLeft.X

        'Calculate the new height and width of the selected stroke based on your x and y values
        ' First, determine if the height has been adjusted by the user
        Dim yAdjustment As Double
        Dim xAdjustment As Double
        Dim newVerticalAlignment As VerticalAlignment
        Dim newHorizontalAlignment As HorizontalAlignment
        ' Edges are compared with exact <>, so any floating point difference counts as a change.
        ' If both top and bottom changed, only the bottom is used, anchored at the top. A rect
        ' shifted down by 10 at the same height therefore stretches the stroke by 10 instead of
        ' moving it. When no edge changed, the factor is 1.
        If bounds.BottomLeft.Y <> newRect.BottomLeft.Y Then
            ' Adjust Bottom Vertical Alignment
            newVerticalAlignment = VerticalAlignment.Bottom
            ' For example, a bottom at 100 moved to 120 gives -20, which later becomes a height 20
            ' larger.
            yAdjustment = bounds.BottomLeft.Y - newRect.BottomLeft.Y
        Else
            ' Adjust Top Vertical Alignment
            newVerticalAlignment = VerticalAlignment.Top
            yAdjustment = bounds.TopLeft.Y - newRect.TopLeft.Y
        End If

        ' Next, determine if the width has been adjusted by the user
        If bounds.TopLeft.X <> newRect.TopLeft.X Then
            ' Adjust Left Horizontal Alignment
            newHorizontalAlignment = HorizontalAlignment.Left
            ' For example, a left edge at 50 moved to 40 gives 10, which becomes a growth of 10
            ' through the sign flip below.
            xAdjustment = bounds.TopLeft.X - newRect.TopLeft.X
        Else
            ' Adjust Right Horizontal Alignment
            newHorizontalAlignment = HorizontalAlignment.Right
            xAdjustment = bounds.TopRight.X - newRect.TopRight.X
        End If

        Dim dragdeltavertical As Double = 0
        Dim dragdeltahorizontal As Double = 0
        Dim newHeight As Double

        'Set the vertical adjustment amount that will be used to resize
        Select Case newVerticalAlignment
            Case VerticalAlignment.Bottom
                ' As in the instance Resize, dragdelta holds the shrink amount. Top and Left flip
                ' the sign so that moving that edge outward grows the stroke.
                dragdeltavertical = yAdjustment
                Exit Select
            Case VerticalAlignment.Top
                dragdeltavertical = -yAdjustment
                Exit Select
        End Select

        'Set the horizontal adjustment amount that will be used to resize
        Select Case newHorizontalAlignment
            Case HorizontalAlignment.Left
                dragdeltahorizontal = -xAdjustment
                Exit Select
            Case HorizontalAlignment.Right
                dragdeltahorizontal = xAdjustment
                Exit Select
        End Select

        Dim previousWidth As Double = width - dragdeltahorizontal
        newHeight = height - dragdeltavertical

        'Now calculate the percent the object has changed in reference to the original dimensions
        Dim xScaleFactor = previousWidth / width
        Dim yScaleFactor = newHeight / height

        'Next, determine where the anchor point will be located
        Dim anchorX As Double
        Dim anchorY As Double

        'Since we only resize from one side, then one anchor point (anchorX, anchorY) is needed
        ' Anchor point is from the opposing corner
        ' Figure out what corner is the opposing corner based on the alignment
        If newVerticalAlignment <> VerticalAlignment.Stretch And newHorizontalAlignment <> HorizontalAlignment.Stretch Then
            'Is not stretched out in any direction
            Select Case newVerticalAlignment
                ' Here the alignments are always Bottom or Top and Left or Right, so the anchor is
                ' always the corner opposite the two moved edges.
                Case VerticalAlignment.Bottom
                    Select Case newHorizontalAlignment
                        Case HorizontalAlignment.Left
                            ' Anchor point is to (Right, Top)
                            anchorX = selectedStroke.GetBounds().TopRight.X
                            anchorY = selectedStroke.GetBounds().TopRight.Y
                        Case HorizontalAlignment.Right
                            ' Anchor point is to (Left, Top)
                            anchorX = selectedStroke.GetBounds().TopLeft.X
                            anchorY = selectedStroke.GetBounds().TopLeft.Y
                        Case HorizontalAlignment.Center
                    End Select
                Case VerticalAlignment.Top
                    Select Case newHorizontalAlignment
                        Case HorizontalAlignment.Left
                            ' Anchor point is to (Right, Bottom)
                            anchorX = selectedStroke.GetBounds().BottomRight.X
                            anchorY = selectedStroke.GetBounds().BottomRight.Y
                        Case HorizontalAlignment.Right
                            ' Anchor point is to (Left, Bottom)
                            anchorX = selectedStroke.GetBounds().BottomLeft.X
                            anchorY = selectedStroke.GetBounds().BottomLeft.Y
                    End Select
                Case VerticalAlignment.Center
            End Select
        Else
            'Vertically stretched
            'OR Horizontally stretched
            Select Case newVerticalAlignment
                Case VerticalAlignment.Bottom
                    anchorY = selectedStroke.GetBounds().TopLeft.Y
                    anchorX = selectedStroke.GetBounds().TopLeft.X
                Case VerticalAlignment.Top
                    anchorY = selectedStroke.GetBounds().BottomLeft.Y
                    anchorX = selectedStroke.GetBounds().BottomLeft.X
            End Select

            Select Case newHorizontalAlignment
                Case HorizontalAlignment.Left
                    ' Anchor point is to (Right, Top)
                    anchorY = selectedStroke.GetBounds().TopRight.Y
                    anchorX = selectedStroke.GetBounds().TopRight.X
                Case HorizontalAlignment.Right
                    ' Anchor point is to (Left, Top)
                    anchorY = selectedStroke.GetBounds().TopLeft.Y
                    anchorX = selectedStroke.GetBounds().TopLeft.X
            End Select
        End If

        'Transform the selectedStroke to its new size
        Dim transformMatrix As New Matrix()
        transformMatrix.ScaleAt(xScaleFactor, yScaleFactor, anchorX, anchorY)
        ' False keeps the stylus tip size, so the line thickness is not scaled.
        selectedStroke.Transform(transformMatrix, False)

    End Sub

    ''' <summary>
    ''' Removes both group handlers, this one included. The DragDelta handler wired through Handles
    ''' stays attached.
    ''' </summary>
    Private Sub DetachGroupedThumbs()
        RemoveHandler ThumbGroup.Resize, AddressOf GroupThumbResize

        RemoveHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub
End Class
