' Resizes and moves items placed on a Canvas, each of which may wrap a nested element positioned
' on an InkCanvas. A drag on a thumb is not applied directly: its DragDelta handler re-raises the
' change through the shared ThumbGroup events, and each thumb subscribed there applies it to its
' own DataContext item, so grouped items change together. Resizing turns the drag into per-edge
' shrink amounts, optionally snaps them to GridAdorner.GridIntervalValue, optionally keeps the
' aspect ratio, then shifts Left/Top to allow for rotation and render-transform origin before
' setting Width and Height. Subscriptions to the shared events last until DetachGroupedThumbs
' runs.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects

''' <summary>
''' A thumb whose own HorizontalAlignment and VerticalAlignment name the edge or corner it drags;
''' Resize compares them with the alignments carried by each group event.
''' </summary>
Public Class ResizeThumb
	Inherits ValvivioMapThumb

	''' <summary>
	''' Each instance subscribes to the shared ThumbGroup events, so every resize thumb alive
	''' receives every group resize until it detaches.
	''' </summary>
	Public Sub New()
		AddHandler DragDelta, New DragDeltaEventHandler(AddressOf Me.ResizeThumb_DragDelta)
		AddHandler ThumbGroup.Resize, New ThumbGroup.ResizeHandler(AddressOf Me.GroupThumbResize)
		AddHandler ThumbGroup.DetachGroupedThumbs, New ThumbGroup.DetachGroupedThumbsEventHandler(AddressOf Me.DetachGroupedThumbs)
	End Sub

	''' <summary>
	''' Called for every subscribed thumb on each group resize; Resize discards the call unless this
	''' thumb sits at the same edge or corner as the one dragged.
	''' </summary>
	Private Sub GroupThumbResize(e As ResizeEventArgs)
		Resize(e.HorizontalChange, e.VerticalChange, e.HorizontalAlignment, e.VerticalAlignment)
	End Sub

	''' <summary>
	''' Re-broadcasts the drag with this thumb's alignments instead of resizing directly, so every
	''' grouped item with a thumb at the same position resizes by the same amount. Marking the event
	''' handled stops it bubbling further.
	''' </summary>
	Private Sub ResizeThumb_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
		ThumbGroup.RaiseResize(e.HorizontalChange, e.VerticalChange, Me.HorizontalAlignment, Me.VerticalAlignment)
		e.Handled = True
	End Sub

	''' <summary>
	''' scale and scaleX are the amounts by which height and width shrink: positive shrinks,
	''' negative grows, and the new size is the actual size minus them. Each is capped at actual
	''' size minus the minimum (infinite minimum counts as 0). Example: ActualHeight 100, MinHeight
	''' 20, top edge dragged down 120 gives scale = Min(120, 80) = 80, so the height becomes 20. For
	''' the bottom and right edges the drag is negated, because dragging them outward is positive
	''' but must grow the item.
	''' </summary>
	Private Sub Resize(deltaWidth As Double, deltaHeight As Double, halign As System.Windows.HorizontalAlignment, valign As System.Windows.VerticalAlignment)
		' Only the thumb at the matching edge or corner acts; the item's other thumbs receive the
		' same event and ignore it.
		If VerticalAlignment = valign And HorizontalAlignment = halign Then
			Dim dragItem As FrameworkElement = TryCast(DataContext, FrameworkElement)
			' A zero move with snapping aligns the item and its nested element to the grid before
			' the snapped shrink amounts below are applied to it.
			If SnapToGrid Then
				MoveThumb.Move(0, 0, SnapToGrid, dragItem)
			End If
			If dragItem IsNot Nothing Then
				Dim dragDeltaVertical, dragDeltaHorizontal As Double
				Dim scale As [Double] = 0
				Dim scaleX As [Double] = 0
				' The angle is passed to Math.Sin and Math.Cos, which take radians.
				Dim angle = RetrieveRotationAngle(dragItem)
				Dim renderTransformOrigin = dragItem.RenderTransformOrigin
				' Center and Stretch alignments match no case and leave scale at 0, so that axis
				' keeps its size; this is how edge thumbs change one dimension only.
				Select Case valign
					Case VerticalAlignment.Bottom
						scale = Math.Min(-deltaHeight, dragItem.ActualHeight - (If([Double].IsInfinity(dragItem.MinHeight), 0, dragItem.MinHeight)))
						Exit Select
					Case VerticalAlignment.Top
						scale = Math.Min(deltaHeight, dragItem.ActualHeight - (If([Double].IsInfinity(dragItem.MinHeight), 0, dragItem.MinHeight)))
						Exit Select
				End Select
				Select Case halign
					Case HorizontalAlignment.Left
						scaleX = Math.Min(deltaWidth, dragItem.ActualWidth - (If([Double].IsInfinity(dragItem.MinWidth), 0, dragItem.MinWidth)))
						Exit Select
					Case HorizontalAlignment.Right
						scaleX = Math.Min(-deltaWidth, dragItem.ActualWidth - (If([Double].IsInfinity(dragItem.MinWidth), 0, dragItem.MinWidth)))
						Exit Select
				End Select
				If SnapToGrid Then
					' Shrink amounts are rounded to whole grid steps. Example with interval 10: 14
					' becomes 10; Math.Round rounds halves to even, so 15 becomes 20 but 25
					' becomes 20.
					scaleX = Math.Round(scaleX / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
					scale = Math.Round(scale / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
					' The test is for the exact type, so subclasses of PlaceableMapItem skip the
					' nested-element grid correction.
					If dragItem.GetType() Is GetType(PlaceableMapItem) AndAlso DirectCast(dragItem, PlaceableMapItem).SelectedItem IsNot Nothing Then
						Dim nestedDragItem As FrameworkElement = DirectCast(dragItem, PlaceableMapItem).SelectedItem
						Dim incrementalChangeLeft, incrementalChangeTop As Double
						incrementalChangeLeft = 0
						incrementalChangeTop = 0
						' For the bottom and right edges the computed point is pushed out by the
						' nested element's size, so the rounding below is taken at that point
						' rather than at the top-left corner.
						If valign = VerticalAlignment.Bottom Then
							incrementalChangeTop = System.Windows.Controls.InkCanvas.GetTop(nestedDragItem) + nestedDragItem.ActualHeight
						End If
						If halign = HorizontalAlignment.Right Then
							incrementalChangeLeft = System.Windows.Controls.InkCanvas.GetLeft(nestedDragItem) + nestedDragItem.ActualWidth
						End If
						Dim originalItemPosition = New Point(System.Windows.Controls.InkCanvas.GetLeft(nestedDragItem) + incrementalChangeLeft, System.Windows.Controls.InkCanvas.GetTop(nestedDragItem) + incrementalChangeTop)
						Dim pointToGridInterval = New Point(Math.Round(originalItemPosition.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue, Math.Round(originalItemPosition.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
						' diff is how far the point lies from its nearest grid multiple; adding it
						' to the shrink amounts moves the resize by that remainder. Example with
						' interval 10: X 47 rounds to 50, diff.X is -3, so scaleX drops by 3 and
						' the width grows by 3.
						Dim diff As Vector = originalItemPosition - pointToGridInterval
						scaleX += diff.X
						scale += diff.Y
					End If
				End If
				' Tentative new size, used only to compare shapes when the aspect ratio is kept.
				dragDeltaHorizontal = dragItem.ActualWidth - scaleX
				dragDeltaVertical = dragItem.ActualHeight - scale
				' Holding either Ctrl key keeps the aspect ratio for any item; without it only
				' nested elements deriving from AuroraDeviceStatus or of type PersonImage keep it,
				' and every other item jumps to Skip and resizes freely.
				If Not (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) Then
					If TypeOf dragItem Is PlaceableMapItem AndAlso CType(dragItem, PlaceableMapItem).SelectedItem IsNot Nothing AndAlso (CType(dragItem, PlaceableMapItem).SelectedItem.GetType.IsSubclassOf(GetType(AuroraDeviceStatus)) OrElse TypeOf CType(dragItem, PlaceableMapItem).SelectedItem Is PersonImage) Then
						GoTo KeepAspectRatio
					End If
					GoTo Skip
				End If
KeepAspectRatio:
				' Ratio is height over width, so a 200 wide by 100 high item gives 0.5.
				Dim dragItemAspectRatio = dragItem.ActualHeight / dragItem.ActualWidth
				Dim dragDeltaAspectRatio = dragDeltaVertical / dragDeltaHorizontal
				' Corner thumb: one shrink amount is recomputed from the other. Example: 200x100
				' item, ratio 0.5, scale 20 and scaleX 10 give a tentative 190x80 with ratio 0.42,
				' which is below 0.5, so scale becomes 10 * 0.5 = 5 and the result is 190x95,
				' again 0.5.
				If Not (valign = VerticalAlignment.Stretch) And Not (halign = HorizontalAlignment.Stretch) Then
					If dragItemAspectRatio < dragDeltaAspectRatio Then
						scaleX = scale / dragItemAspectRatio
					Else
						scale = scaleX * dragItemAspectRatio
					End If
				ElseIf (dragDeltaAspectRatio < dragItemAspectRatio And Not scale = 0) Or (dragDeltaAspectRatio > dragItemAspectRatio And scaleX = 0) Then
					dragDeltaHorizontal = dragDeltaVertical / dragItemAspectRatio
					scaleX = dragItem.ActualWidth - dragDeltaHorizontal
				Else
					dragDeltaVertical = dragDeltaHorizontal * dragItemAspectRatio
					scale = dragItem.ActualHeight - dragDeltaVertical
				End If
Skip:
				' The nested element gets the same shift and size change, using its own
				' render-transform origin, before the outer item is adjusted.
				If dragItem.GetType() Is GetType(PlaceableMapItem) AndAlso DirectCast(dragItem, PlaceableMapItem).SelectedItem IsNot Nothing Then
					Dim nestedDragItem As FrameworkElement = DirectCast(dragItem, PlaceableMapItem).SelectedItem
					Dim nestedDragItemRenderTransformOrigin = nestedDragItem.RenderTransformOrigin
					' Set Left property for rotation.
					Select Case valign
						Case VerticalAlignment.Bottom
							' Changing a rotated element's size moves its rotation pivot, so
							' Left/Top are shifted to keep the opposite edge in place. At angle 0
							' the bottom-edge terms are zero: only the height changes.
							System.Windows.Controls.InkCanvas.SetTop(nestedDragItem, System.Windows.Controls.InkCanvas.GetTop(nestedDragItem) + nestedDragItemRenderTransformOrigin.Y * scale * (1 - Math.Cos(-angle)))
							System.Windows.Controls.InkCanvas.SetLeft(nestedDragItem, System.Windows.Controls.InkCanvas.GetLeft(nestedDragItem) - scale * nestedDragItemRenderTransformOrigin.Y * Math.Sin(-angle))
							Exit Select
						Case VerticalAlignment.Top
							' Set top for original drag delta.
							System.Windows.Controls.InkCanvas.SetTop(nestedDragItem, System.Windows.Controls.InkCanvas.GetTop(nestedDragItem) + scale * Math.Cos(-angle) + nestedDragItemRenderTransformOrigin.Y * scale * (1 - Math.Cos(-angle)))
							System.Windows.Controls.InkCanvas.SetLeft(nestedDragItem, System.Windows.Controls.InkCanvas.GetLeft(nestedDragItem) + scale * Math.Sin(-angle) - nestedDragItemRenderTransformOrigin.Y * scale * Math.Sin(-angle))
							Exit Select
					End Select

					Select Case halign
						Case HorizontalAlignment.Left
							System.Windows.Controls.InkCanvas.SetTop(nestedDragItem, System.Windows.Controls.InkCanvas.GetTop(nestedDragItem) + scaleX * Math.Sin(angle) - nestedDragItemRenderTransformOrigin.X * scaleX * Math.Sin(angle))
							' At angle 0 this reduces to Left + scaleX, keeping the right edge
							' fixed while the left edge moves.
							System.Windows.Controls.InkCanvas.SetLeft(nestedDragItem, System.Windows.Controls.InkCanvas.GetLeft(nestedDragItem) + scaleX * Math.Cos(angle) + nestedDragItemRenderTransformOrigin.X * scaleX * (1 - Math.Cos(angle)))
							Exit Select
						Case HorizontalAlignment.Right
							' At angle 0 both right-edge terms are zero: only the width changes
							' and the left edge stays.
							System.Windows.Controls.InkCanvas.SetTop(nestedDragItem, System.Windows.Controls.InkCanvas.GetTop(nestedDragItem) - nestedDragItemRenderTransformOrigin.X * scaleX * Math.Sin(angle))
							System.Windows.Controls.InkCanvas.SetLeft(nestedDragItem, System.Windows.Controls.InkCanvas.GetLeft(nestedDragItem) + scaleX * nestedDragItemRenderTransformOrigin.X * (1 - Math.Cos(angle)))
							Exit Select
					End Select
					' The nested element's new size is its own actual size minus the same shrink
					' amounts as the outer item, so both change by equal amounts. Results are held
					' at MinWidth and MinHeight, and an infinite result is replaced by the
					' minimum.
					dragDeltaHorizontal = nestedDragItem.ActualWidth - scaleX
					dragDeltaVertical = nestedDragItem.ActualHeight - scale
					nestedDragItem.Width = Math.Max(If(Double.IsInfinity(nestedDragItem.MinWidth), 0, nestedDragItem.MinWidth), If(Double.IsInfinity(dragDeltaHorizontal), nestedDragItem.MinWidth, dragDeltaHorizontal))
					nestedDragItem.Height = Math.Max(If(Double.IsInfinity(nestedDragItem.MinHeight), 0, nestedDragItem.MinHeight), If(Double.IsInfinity(dragDeltaVertical), nestedDragItem.MinHeight, dragDeltaVertical))
				End If
				' Set Left property for rotation.
				Select Case valign
					Case VerticalAlignment.Bottom
						Canvas.SetTop(dragItem, Canvas.GetTop(dragItem) + renderTransformOrigin.Y * scale * (1 - Math.Cos(-angle)))
						Canvas.SetLeft(dragItem, Canvas.GetLeft(dragItem) - scale * renderTransformOrigin.Y * Math.Sin(-angle))
						Exit Select
					Case VerticalAlignment.Top
						' Set top for original drag delta.
						Canvas.SetTop(dragItem, Canvas.GetTop(dragItem) + scale * Math.Cos(-angle) + renderTransformOrigin.Y * scale * (1 - Math.Cos(-angle)))
						Canvas.SetLeft(dragItem, Canvas.GetLeft(dragItem) + scale * Math.Sin(-angle) - renderTransformOrigin.Y * scale * Math.Sin(-angle))
						Exit Select
				End Select

				Select Case halign
					Case HorizontalAlignment.Left
						Canvas.SetTop(dragItem, Canvas.GetTop(dragItem) + scaleX * Math.Sin(angle) - renderTransformOrigin.X * scaleX * Math.Sin(angle))
						Canvas.SetLeft(dragItem, Canvas.GetLeft(dragItem) + scaleX * Math.Cos(angle) + renderTransformOrigin.X * scaleX * (1 - Math.Cos(angle)))
						Exit Select
					Case HorizontalAlignment.Right
						Canvas.SetTop(dragItem, Canvas.GetTop(dragItem) - renderTransformOrigin.X * scaleX * Math.Sin(angle))
						Canvas.SetLeft(dragItem, Canvas.GetLeft(dragItem) + scaleX * renderTransformOrigin.X * (1 - Math.Cos(angle)))
						Exit Select
				End Select
				' Recomputed from the outer item's own size, because the earlier values may have
				' come from the nested element.
				dragDeltaHorizontal = dragItem.ActualWidth - scaleX
				dragDeltaVertical = dragItem.ActualHeight - scale
				dragItem.Width = Math.Max(If(Double.IsInfinity(dragItem.MinWidth), 0, dragItem.MinWidth), If(Double.IsInfinity(dragDeltaHorizontal), dragItem.MinWidth, dragDeltaHorizontal))
				dragItem.Height = Math.Max(If(Double.IsInfinity(dragItem.MinHeight), 0, dragItem.MinHeight), If(Double.IsInfinity(dragDeltaVertical), dragItem.MinHeight, dragDeltaVertical))
			End If
		End If
	End Sub

	''' <summary>
	''' Removing with a fresh delegate works because VB compares delegates by target and method.
	''' This runs while DetachGroupedThumbs is being raised; .NET invokes the delegate list taken
	''' when raising began, so the other thumbs are still called.
	''' </summary>
	Private Sub DetachGroupedThumbs()
		RemoveHandler ThumbGroup.Resize, New ThumbGroup.ResizeHandler(AddressOf Me.GroupThumbResize)
		RemoveHandler ThumbGroup.DetachGroupedThumbs, New ThumbGroup.DetachGroupedThumbsEventHandler(AddressOf Me.DetachGroupedThumbs)
	End Sub

	' This version is for testing on other maps such as person details etc.  where we are not adding resizeable ink strokes.
	Public Shared Sub ResizeElement(itemToResize As FrameworkElement, snapToGrid As Boolean, currentInkCanvas As InkCanvas, deltaWidth As Double, deltaHeight As Double, halign As System.Windows.HorizontalAlignment, valign As System.Windows.VerticalAlignment)
		Dim dragItem As PlaceableMapItem = New PlaceableMapItem
		' Forces a layout pass so ActualWidth and ActualHeight are current before they are copied
		' to the wrapper and used below.
		itemToResize.UpdateLayout()
		dragItem.SelectedItemParent = currentInkCanvas
		dragItem.SelectedItem = itemToResize
		dragItem.Height = itemToResize.ActualHeight
		dragItem.Width = itemToResize.ActualWidth

		If dragItem IsNot Nothing Then
			Dim dragDeltaVertical, dragDeltaHorizontal As Double
			Dim scale As [Double] = 0
			Dim scaleX As [Double] = 0
			Dim angle = RetrieveRotationAngle(dragItem)
			Dim renderTransformOrigin = dragItem.RenderTransformOrigin
			Select Case valign
				Case VerticalAlignment.Bottom
					scale = Math.Min(-deltaHeight, itemToResize.ActualHeight - (If([Double].IsInfinity(itemToResize.MinHeight), 0, itemToResize.MinHeight)))
					Exit Select
				Case VerticalAlignment.Top
					scale = Math.Min(deltaHeight, itemToResize.ActualHeight - (If([Double].IsInfinity(itemToResize.MinHeight), 0, itemToResize.MinHeight)))
					Exit Select
			End Select
			Select Case halign
				Case HorizontalAlignment.Left
					scaleX = Math.Min(deltaWidth, itemToResize.ActualWidth - (If([Double].IsInfinity(itemToResize.MinWidth), 0, itemToResize.MinWidth)))
					Exit Select
				Case HorizontalAlignment.Right
					scaleX = Math.Min(-deltaWidth, itemToResize.ActualWidth - (If([Double].IsInfinity(itemToResize.MinWidth), 0, itemToResize.MinWidth)))
					Exit Select
			End Select
			dragDeltaHorizontal = itemToResize.ActualWidth - scaleX
			dragDeltaVertical = itemToResize.ActualHeight - scale
			If snapToGrid Then
				scaleX = Math.Round(scaleX / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
				scale = Math.Round(scale / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
			End If
			If Not (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) Then
				' AndAlso binds tighter than OrElse, so the PersonImage test applies to the
				' wrapped element on its own.
				If TypeOf dragItem Is PlaceableMapItem AndAlso dragItem.SelectedItem IsNot Nothing AndAlso (dragItem.SelectedItem.GetType.IsSubclassOf(GetType(AuroraDeviceStatus))) OrElse TypeOf dragItem.SelectedItem Is PersonImage Then
					GoTo KeepAspectRatio
				End If
				GoTo Skip
			End If
KeepAspectRatio:
			' Ratio and tentative sizes here come from the wrapped element, because the wrapper
			' only copies its size.
			Dim dragItemAspectRatio = itemToResize.ActualHeight / itemToResize.ActualWidth
			Dim dragDeltaAspectRatio = dragDeltaVertical / dragDeltaHorizontal

			If Not (valign = VerticalAlignment.Stretch) And Not (halign = HorizontalAlignment.Stretch) Then
				If dragItemAspectRatio < dragDeltaAspectRatio Then
					scaleX = scale / dragItemAspectRatio
				Else
					scale = scaleX * dragItemAspectRatio
				End If
			ElseIf (dragDeltaAspectRatio < dragItemAspectRatio And Not scale = 0) Or (dragDeltaAspectRatio > dragItemAspectRatio And scaleX = 0) Then
				dragDeltaHorizontal = dragDeltaVertical / dragItemAspectRatio
				scaleX = itemToResize.ActualWidth - dragDeltaHorizontal
			Else
				dragDeltaVertical = dragDeltaHorizontal * dragItemAspectRatio
				scale = itemToResize.ActualHeight - dragDeltaVertical
			End If
Skip:
			' The wrapper is always an exact PlaceableMapItem holding itemToResize, so this block
			' resizes the element itself.
			If dragItem.GetType() Is GetType(PlaceableMapItem) AndAlso dragItem.SelectedItem IsNot Nothing Then
				Dim nestedDragItem As FrameworkElement = dragItem.SelectedItem
				Dim nestedDragItemRenderTransformOrigin = nestedDragItem.RenderTransformOrigin
				' Set Left property for rotation.
				Select Case valign
					Case VerticalAlignment.Bottom
						InkCanvas.SetTop(nestedDragItem, InkCanvas.GetTop(nestedDragItem) + nestedDragItemRenderTransformOrigin.Y * scale * (1 - Math.Cos(-angle)))
						InkCanvas.SetLeft(nestedDragItem, InkCanvas.GetLeft(nestedDragItem) - scale * nestedDragItemRenderTransformOrigin.Y * Math.Sin(-angle))
						Exit Select
					Case VerticalAlignment.Top
						' Set top for original drag delta.
						InkCanvas.SetTop(nestedDragItem, InkCanvas.GetTop(nestedDragItem) + scale * Math.Cos(-angle) + nestedDragItemRenderTransformOrigin.Y * scale * (1 - Math.Cos(-angle)))
						InkCanvas.SetLeft(nestedDragItem, InkCanvas.GetLeft(nestedDragItem) + scale * Math.Sin(-angle) - nestedDragItemRenderTransformOrigin.Y * scale * Math.Sin(-angle))
						Exit Select
				End Select

				Select Case halign
					Case HorizontalAlignment.Left
						InkCanvas.SetTop(nestedDragItem, InkCanvas.GetTop(nestedDragItem) + scaleX * Math.Sin(angle) - nestedDragItemRenderTransformOrigin.X * scaleX * Math.Sin(angle))
						InkCanvas.SetLeft(nestedDragItem, InkCanvas.GetLeft(nestedDragItem) + scaleX * Math.Cos(angle) + nestedDragItemRenderTransformOrigin.X * scaleX * (1 - Math.Cos(angle)))
						Exit Select
					Case HorizontalAlignment.Right
						InkCanvas.SetTop(nestedDragItem, InkCanvas.GetTop(nestedDragItem) - nestedDragItemRenderTransformOrigin.X * scaleX * Math.Sin(angle))
						InkCanvas.SetLeft(nestedDragItem, InkCanvas.GetLeft(nestedDragItem) + scaleX * nestedDragItemRenderTransformOrigin.X * (1 - Math.Cos(angle)))
						Exit Select
				End Select
				dragDeltaHorizontal = nestedDragItem.ActualWidth - scaleX
				dragDeltaVertical = nestedDragItem.ActualHeight - scale
				nestedDragItem.Width = Math.Max(If(Double.IsInfinity(nestedDragItem.MinWidth), 0, nestedDragItem.MinWidth), If(Double.IsInfinity(dragDeltaHorizontal), nestedDragItem.MinWidth, dragDeltaHorizontal))
				nestedDragItem.Height = Math.Max(If(Double.IsInfinity(nestedDragItem.MinHeight), 0, nestedDragItem.MinHeight), If(Double.IsInfinity(dragDeltaVertical), nestedDragItem.MinHeight, dragDeltaVertical))
			End If
			' Set Left property for rotation.
			Select Case valign
				Case VerticalAlignment.Bottom
					Canvas.SetTop(dragItem, Canvas.GetTop(dragItem) + renderTransformOrigin.Y * scale * (1 - Math.Cos(-angle)))
					Canvas.SetLeft(dragItem, Canvas.GetLeft(dragItem) - scale * renderTransformOrigin.Y * Math.Sin(-angle))
					Exit Select
				Case VerticalAlignment.Top
					' Set top for original drag delta.
					Canvas.SetTop(dragItem, Canvas.GetTop(dragItem) + scale * Math.Cos(-angle) + renderTransformOrigin.Y * scale * (1 - Math.Cos(-angle)))
					Canvas.SetLeft(dragItem, Canvas.GetLeft(dragItem) + scale * Math.Sin(-angle) - renderTransformOrigin.Y * scale * Math.Sin(-angle))
					Exit Select
			End Select

			Select Case halign
				Case HorizontalAlignment.Left
					Canvas.SetTop(dragItem, Canvas.GetTop(dragItem) + scaleX * Math.Sin(angle) - renderTransformOrigin.X * scaleX * Math.Sin(angle))
					Canvas.SetLeft(dragItem, Canvas.GetLeft(dragItem) + scaleX * Math.Cos(angle) + renderTransformOrigin.X * scaleX * (1 - Math.Cos(angle)))
					Exit Select
				Case HorizontalAlignment.Right
					Canvas.SetTop(dragItem, Canvas.GetTop(dragItem) - renderTransformOrigin.X * scaleX * Math.Sin(angle))
					Canvas.SetLeft(dragItem, Canvas.GetLeft(dragItem) + scaleX * renderTransformOrigin.X * (1 - Math.Cos(angle)))
					Exit Select
			End Select
		End If
		dragItem.Detach()
	End Sub
End Class

''' <summary>
''' A thumb that moves its DataContext item, and any nested element inside it, by the drag delta,
''' shared across the group like the resize thumb.
''' </summary>
Public Class MoveThumb
	Inherits ValvivioMapThumb

	Public Sub New()
		Cursor = Cursors.SizeAll
		AddHandler DragDelta, New DragDeltaEventHandler(AddressOf Me.MoveThumb_DragDelta)
		AddHandler ThumbGroup.Move, New ThumbGroup.MoveHandler(AddressOf Me.GroupThumbMove)
		AddHandler ThumbGroup.DetachGroupedThumbs, New ThumbGroup.DetachGroupedThumbsEventHandler(AddressOf Me.DetachGroupedThumbs)
	End Sub

	Private Sub GroupThumbMove(e As MoveEventArgs)
		Me.Move(e.HorizontalChange, e.VerticalChange, e.OriginalItemMoved)
	End Sub

	''' <summary>
	''' Broadcasts the drag with the item this thumb drags, so each grouped item corrects the delta
	''' against the same item's rotation.
	''' </summary>
	Private Sub MoveThumb_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
		ThumbGroup.RaiseMove(e.HorizontalChange, e.VerticalChange, TryCast(DataContext, FrameworkElement))
		e.Handled = True
	End Sub

	''' <summary>
	''' With snapping, the delta is rounded to the grid and the nested element is moved to its
	''' nearest grid point, with the outer item shifted back by the same remainder so the two stay
	''' in step. Example with interval 10: nested at (47, 33) snaps to (50, 30), diff is (-3, 3), so
	''' the outer Left rises by 3 and Top falls by 3. The corrected delta is then added to both.
	''' </summary>
	Private Sub Move(horizontalChange As Double, verticalChange As Double, originalItemMoved As FrameworkElement)
		Dim dragItem As FrameworkElement = TryCast(DataContext, FrameworkElement)
		If SnapToGrid Then
			horizontalChange = Math.Round(horizontalChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
			verticalChange = Math.Round(verticalChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
			If dragItem.GetType() Is GetType(PlaceableMapItem) AndAlso DirectCast(dragItem, PlaceableMapItem).SelectedItem IsNot Nothing Then
				Dim originalitem As FrameworkElement = DirectCast(dragItem, PlaceableMapItem).SelectedItem

				Dim originalItemPosition = New Point(System.Windows.Controls.Canvas.GetLeft(dragItem), System.Windows.Controls.Canvas.GetTop(dragItem))
				Dim selectedItemPosition = New Point(System.Windows.Controls.InkCanvas.GetLeft(originalitem), System.Windows.Controls.InkCanvas.GetTop(originalitem))

				Dim pointToGridInterval = New Point(Math.Round(selectedItemPosition.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue, Math.Round(selectedItemPosition.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
				Dim diff As Vector = selectedItemPosition - pointToGridInterval
				System.Windows.Controls.InkCanvas.SetLeft(originalitem, pointToGridInterval.X)
				System.Windows.Controls.InkCanvas.SetTop(originalitem, pointToGridInterval.Y)

				System.Windows.Controls.Canvas.SetLeft(dragItem, System.Windows.Controls.Canvas.GetLeft(dragItem) - diff.X)
				System.Windows.Controls.Canvas.SetTop(dragItem, System.Windows.Controls.Canvas.GetTop(dragItem) - diff.Y)
			End If
		End If
		If dragItem IsNot Nothing Then
			Dim delta = New Point(horizontalChange, verticalChange)
			' This adjusts the delta in an accurate way so that the highlight box aligns properly.
			delta = [CorrectXYRotation](originalItemMoved, delta)
			System.Windows.Controls.Canvas.SetLeft(dragItem, System.Windows.Controls.Canvas.GetLeft(dragItem) + delta.X)
			System.Windows.Controls.Canvas.SetTop(dragItem, System.Windows.Controls.Canvas.GetTop(dragItem) + delta.Y)
			' The nested element is an InkCanvas child, so it is moved with InkCanvas Left/Top, by
			' the same delta as the outer Canvas item.
			If dragItem.GetType() Is GetType(PlaceableMapItem) AndAlso DirectCast(dragItem, PlaceableMapItem).SelectedItem IsNot Nothing Then
				Dim originalitem As FrameworkElement = DirectCast(dragItem, PlaceableMapItem).SelectedItem
				System.Windows.Controls.InkCanvas.SetLeft(originalitem, System.Windows.Controls.InkCanvas.GetLeft(originalitem) + delta.X)
				System.Windows.Controls.InkCanvas.SetTop(originalitem, System.Windows.Controls.InkCanvas.GetTop(originalitem) + delta.Y)
			End If
		End If
	End Sub

	''' <summary>
	''' Shared form of the move with the snapping flag and item passed in; rotation correction uses
	''' the nested element and is skipped when there is none. Resize calls it with zero changes,
	''' which rounding leaves at zero, to align the item to the grid first.
	''' </summary>
	Public Shared Sub Move(horizontalChange As Double, verticalChange As Double, snapToGrid As Boolean, item As FrameworkElement)
		Dim originalItem As FrameworkElement = Nothing
		If item.GetType() Is GetType(PlaceableMapItem) AndAlso DirectCast(item, PlaceableMapItem).SelectedItem IsNot Nothing Then
			originalItem = DirectCast(item, PlaceableMapItem).SelectedItem
		End If
		If snapToGrid Then
			horizontalChange = Math.Round(horizontalChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
			verticalChange = Math.Round(verticalChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
			If originalItem IsNot Nothing Then
				Dim originalItemPosition = New Point(System.Windows.Controls.Canvas.GetLeft(item), System.Windows.Controls.Canvas.GetTop(item))
				Dim selectedItemPosition = New Point(System.Windows.Controls.InkCanvas.GetLeft(originalItem), System.Windows.Controls.InkCanvas.GetTop(originalItem))

				Dim pointToGridInterval = New Point(Math.Round(selectedItemPosition.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue, Math.Round(selectedItemPosition.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
				Dim diff As Vector = selectedItemPosition - pointToGridInterval
				System.Windows.Controls.InkCanvas.SetLeft(originalItem, pointToGridInterval.X)
				System.Windows.Controls.InkCanvas.SetTop(originalItem, pointToGridInterval.Y)

				System.Windows.Controls.Canvas.SetLeft(item, System.Windows.Controls.Canvas.GetLeft(item) - diff.X)
				System.Windows.Controls.Canvas.SetTop(item, System.Windows.Controls.Canvas.GetTop(item) - diff.Y)
			End If
		End If

		If item IsNot Nothing Then
			Dim delta = New Point(horizontalChange, verticalChange)
			If originalItem IsNot Nothing Then
				' This adjusts the delta in an accurate way so that the highlight box aligns properly.
				delta = [CorrectXYRotation](originalItem, delta)
			End If
			System.Windows.Controls.Canvas.SetLeft(item, System.Windows.Controls.Canvas.GetLeft(item) + delta.X)
			System.Windows.Controls.Canvas.SetTop(item, System.Windows.Controls.Canvas.GetTop(item) + delta.Y)
			If originalItem IsNot Nothing Then
				System.Windows.Controls.InkCanvas.SetLeft(originalItem, System.Windows.Controls.InkCanvas.GetLeft(originalItem) + delta.X)
				System.Windows.Controls.InkCanvas.SetTop(originalItem, System.Windows.Controls.InkCanvas.GetTop(originalItem) + delta.Y)
			End If
		End If
	End Sub

	''' <summary>
	''' Stops this thumb from receiving group moves and further detach events.
	''' </summary>
	Private Sub DetachGroupedThumbs()
		RemoveHandler ThumbGroup.Move, New ThumbGroup.MoveHandler(AddressOf Me.GroupThumbMove)
		RemoveHandler ThumbGroup.DetachGroupedThumbs, New ThumbGroup.DetachGroupedThumbsEventHandler(AddressOf Me.DetachGroupedThumbs)
	End Sub
End Class
