' Lets the user rotate a map element, the thumb's DataContext, by dragging, and keeps all thumbs
' in a group in step. Drag start records the rotation center and start vector in shared
' ValvivioMapThumb state and raises the group's BeginRotate, where each thumb snapshots its base
' angle. Each drag delta turns the mouse offset into a delta angle and raises EndRotate, so every
' attached thumb applies its base angle plus that delta, optionally snapped. For a
' PlaceableMapItem with a selected stroke, the stroke points themselves are rotated about the
' stroke's center.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media

Public Class RotateInkThumb
    Inherits ValvivioMapThumb

    ''' <summary>
    ''' Cached visual parent of the DataContext element, used as the coordinate space for the mouse
    ''' position and the center point.
    ''' </summary>
    Private _currentRoot As FrameworkElement
    Private _rotateTransform As System.Windows.Media.RotateTransform
    Private _itemAngle As Double
    Private Shared _curConverter As New RotateThumbCursorConverter

    Private ReadOnly Property CurrentRoot As FrameworkElement
        Get
            ' Computed once and never refreshed, so the element is assumed to keep the same
            ' parent.
            If _currentRoot Is Nothing Then
                Dim element As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
                _currentRoot = TryCast(VisualTreeHelper.GetParent(element), FrameworkElement)
            End If
            Return _currentRoot
        End Get
    End Property

    Private ReadOnly Property RotateTransform As System.Windows.Media.RotateTransform
        Get
            ' Reuses the element's RotateTransform, or installs a new one at 0 in place of any
            ' other transform. In both cases the origin moves to the element's center, so rotation
            ' happens about its middle.
            If _rotateTransform Is Nothing Then
                Dim element As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
                _rotateTransform = TryCast(element.RenderTransform, System.Windows.Media.RotateTransform)
                If _rotateTransform Is Nothing Then
                    _rotateTransform = New System.Windows.Media.RotateTransform(0)
                    element.RenderTransform = _rotateTransform
                    _itemAngle = _rotateTransform.Angle
                End If
                element.RenderTransformOrigin = New Point(0.5, 0.5)
            End If
            Return _rotateTransform
        End Get
    End Property

    Private Property ItemAngle As Double
        Get
            Return _itemAngle
        End Get
        Set(value As Double)
            _itemAngle = value
        End Set
    End Property

    ''' <summary>
    ''' Center of the selected stroke's bounds, captured once at rotation start so every delta
    ''' rotates about the same point while the bounds change.
    ''' </summary>
    Private Property SelectedItemCenter As Point

    ''' <summary>
    ''' Angle last applied to the stroke points. Each delta undoes it first, so the stroke ends at
    ''' the absolute angle instead of accumulating.
    ''' </summary>
    Private Property LastAngle As Double

    ''' <summary>
    ''' These group handlers stay attached until DetachGroupedThumbs removes them.
    ''' </summary>
    Public Sub New()
        AddHandler ThumbGroup.BeginRotate, AddressOf GroupRotateBeginRotate
        AddHandler ThumbGroup.EndRotate, AddressOf EndRotate
        AddHandler ThumbGroup.RotateCompleted, AddressOf RotateCompleted
        AddHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

    Private Sub RotateThumb_DragStarted(sender As Object, e As DragStartedEventArgs) Handles Me.DragStarted
        ' Sets the shared center and start vector that DragDelta reads.
        BeginRotate()
        ThumbGroup.RaiseBeginRotate()
    End Sub

    Private Sub RotateThumb_DragDelta(sender As Object, e As DragDeltaEventArgs) Handles Me.DragDelta
        Dim position As Point = Mouse.GetPosition(CurrentRoot)
        ' Vector.AngleBetween gives a signed angle in degrees. A start of (10,0) and a current
        ' offset of (0,10) give 90.
        Dim delta As Vector = Point.Subtract(position, ValvivioMapThumb.CenterPoint)
        ValvivioMapThumb.DeltaAngle = Vector.AngleBetween(ValvivioMapThumb.Start, delta)
        ' Raised on every delta, not only at drag end; each grouped thumb reapplies its angle from
        ' the shared DeltaAngle.
        ThumbGroup.RaiseEndRotate()
    End Sub

    Private Sub RotateThumb_DragCompleted(sender As Object, e As DragCompletedEventArgs) Handles Me.DragCompleted
        ThumbGroup.RaiseRotateCompleted()
    End Sub

    Private Sub GroupRotateBeginRotate()
        ' Snapshots the element's current angle as the base for this drag.
        ItemAngle = RotateTransform.Angle
        Dim element As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
        ' An exact type check, so subclasses of PlaceableMapItem are treated as plain elements.
        ' SelectedItem must be a Stroke for the cast.
        If element.GetType Is GetType(PlaceableMapItem) AndAlso DirectCast(element, PlaceableMapItem).SelectedItem IsNot Nothing Then
            Dim stroke As Stroke = CType(DirectCast(element, PlaceableMapItem).SelectedItem, Stroke)
            Dim strokeHeight As Double
            Dim strokeWidth As Double = stroke.GetBounds.TopRight.X - stroke.GetBounds.TopLeft.X
            strokeHeight = stroke.GetBounds.BottomLeft.Y - stroke.GetBounds.TopLeft.Y
            ' The center is top-left plus half the size, so bounds at (10,20) sized 40x60 give
            ' (30,50).
            SelectedItemCenter = New Point(stroke.GetBounds.TopLeft.X + strokeWidth / 2, stroke.GetBounds.TopLeft.Y + strokeHeight / 2)
        End If
    End Sub

    Private Sub BeginRotate()
        Dim element As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
        If element IsNot Nothing Then
            ' The origin is taken in element coordinates from RenderTransformOrigin. A 100x50
            ' element with origin (0.5,0.5) gives (50,25), which is then translated into the
            ' root's coordinates.
            Dim origin As New Point(element.ActualWidth * element.RenderTransformOrigin.X, element.ActualHeight * element.RenderTransformOrigin.Y)
            ValvivioMapThumb.CenterPoint = element.TranslatePoint(origin, CurrentRoot)
            Dim position As Point = Mouse.GetPosition(CurrentRoot)
            ValvivioMapThumb.Start = Point.Subtract(position, ValvivioMapThumb.CenterPoint)
        End If
    End Sub

    Private Sub EndRotate()
        Dim element As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
        If element IsNot Nothing AndAlso CurrentRoot IsNot Nothing Then
            ' The delta is rounded to whole degrees and added to the base angle. Base 30 with
            ' delta 12.4 gives 42, and a grid interval of 15 snaps it to Round(2.8)*15 = 45.
            ' Math.Round sends midpoints to the even value.
            Dim angle As Double = ItemAngle + Math.Round(ValvivioMapThumb.DeltaAngle, 0)
            If SnapToGrid Then
                angle = Math.Round(angle / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            End If
            If element.GetType Is GetType(PlaceableMapItem) AndAlso DirectCast(element, PlaceableMapItem).SelectedItem IsNot Nothing Then
                Dim stroke As Stroke = CType(DirectCast(element, PlaceableMapItem).SelectedItem, Stroke)
                ' Undo, then apply the absolute angle. With a last angle of 40 and a new angle of
                ' 45, the stroke turns -40 then 45, a net +5 about the fixed center.
                Dim undoMatrix As New Matrix()
                undoMatrix.RotateAt(-LastAngle, SelectedItemCenter.X, SelectedItemCenter.Y)
                stroke.Transform(undoMatrix, False)
                Dim rotateMatrix As New Matrix()
                rotateMatrix.RotateAt(angle, SelectedItemCenter.X, SelectedItemCenter.Y)
                stroke.Transform(rotateMatrix, False)
                _LastAngle = angle
            End If
            ' The element's own transform takes the same angle whether or not a stroke is
            ' selected.
            RotateTransform.Angle = angle
            element.InvalidateMeasure()
        End If
    End Sub

    ''' <summary>
    ''' Acts only on a PlaceableMapItem DataContext with a selected stroke; other elements keep
    ''' their rotation. The rotation now lives
    ''' in the stroke points, so the element transform returns to 0 and the element is refitted
    ''' to the stroke's new bounds.
    ''' </summary>
    Private Sub RotateCompleted()
        Dim element As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
        If element Is Nothing OrElse element.GetType IsNot GetType(PlaceableMapItem) OrElse DirectCast(element, PlaceableMapItem).SelectedItem Is Nothing Then
            Return
        End If
        ItemAngle = 0
        RotateTransform.Angle = 0
        _LastAngle = 0
        Dim stroke As Stroke
        stroke = CType(DirectCast(element, PlaceableMapItem).SelectedItem, Stroke)
        Canvas.SetTop(element, stroke.GetBounds.TopLeft.Y)
        Canvas.SetLeft(element, stroke.GetBounds.TopLeft.X)
        element.Height = stroke.GetBounds.BottomLeft.Y - stroke.GetBounds.TopLeft.Y
        element.Width = stroke.GetBounds.TopRight.X - stroke.GetBounds.TopLeft.X
        element.InvalidateMeasure()
    End Sub

    ''' <summary>
    ''' Removes the four handlers added in the constructor, including this one, so a later group
    ''' detach no longer reaches this thumb.
    ''' </summary>
    Private Sub DetachGroupedThumbs()
        RemoveHandler ThumbGroup.BeginRotate, AddressOf GroupRotateBeginRotate
        RemoveHandler ThumbGroup.EndRotate, AddressOf EndRotate
        RemoveHandler ThumbGroup.RotateCompleted, AddressOf RotateCompleted
        RemoveHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

    ''' <summary>
    ''' Rotates the stroke points in place by newAngle degrees about the current bounds center. The
    ''' angle is relative, and False leaves the stylus tip shape untransformed.
    ''' </summary>
    Public Shared Sub RotateStroke(element As Stroke, newAngle As Double)
        Dim bounds As Rect = element.GetBounds
        Dim strokeHeight As Double
        Dim rotateMatrix As Matrix
        Dim center As Point
        Dim strokeWidth As Double = bounds.TopRight.X - bounds.TopLeft.X
        strokeHeight = bounds.BottomLeft.Y - bounds.TopLeft.Y
        center = New Point(bounds.TopLeft.X + strokeWidth / 2, bounds.TopLeft.Y + strokeHeight / 2)
        rotateMatrix = New Matrix()
        rotateMatrix.RotateAt(newAngle, center.X, center.Y)
        element.Transform(rotateMatrix, False)
    End Sub
End Class
