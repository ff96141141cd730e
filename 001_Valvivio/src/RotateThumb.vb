Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media

Public Class RotateThumb
    Inherits ValvivioMapThumb

    ''' <summary>
    ''' Cached on first access and never reset. If the item is moved to another parent, the old
    ''' parent is still returned.
    ''' </summary>
    Private _currentRoot As FrameworkElement
    Private _rotateTransform As RotateTransform
    Private _itemAngle As Double

    ''' <summary>
    ''' Keeps track of the current window which the current thumb is occupied
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property CurrentRoot() As FrameworkElement
        Get
            If _currentRoot Is Nothing Then
                Dim item As FrameworkElement = TryCast(DataContext, FrameworkElement)
                ' Mouse positions and CenterPoint are all measured in this parent's coordinates.
                _currentRoot = TryCast(VisualTreeHelper.GetParent(item), FrameworkElement)
            End If
            Return _currentRoot
        End Get
    End Property

    ''' <summary>
    ''' Provides the angle of rotation for a given rotate transform object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property RotateTransform() As RotateTransform
        Get
            If _rotateTransform Is Nothing Then
                Dim item As FrameworkElement = TryCast(DataContext, FrameworkElement)
                ' Any RenderTransform that is not a RotateTransform is replaced, not combined, so
                ' it is lost.
                _rotateTransform = TryCast(item.RenderTransform, RotateTransform)

                If _rotateTransform Is Nothing Then
                    _rotateTransform = New RotateTransform(0)
                    item.RenderTransform = _rotateTransform

                    ' Sync var
                    _itemAngle = _rotateTransform.Angle
                End If
                ' The origin is set to the centre even for an existing RotateTransform.
                ' ResizeInkThumb reads RenderTransformOrigin in its offset math.
                item.RenderTransformOrigin = New Point(0.5, 0.5)
            End If

            Return _rotateTransform
        End Get
    End Property


    ''' <summary>
    ''' Allows the current thumb to keep track of the thumbs specific item angle.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Property ItemAngle() As Double
        Get
            Return _itemAngle
        End Get
        Set
            _itemAngle = value
        End Set
    End Property

    Private Shared _curConverter As New RotateThumbCursorConverter()

    Public Sub New()
        ' Delegate events
        AddHandler ThumbGroup.BeginRotate, AddressOf GroupRotateBeginRotate
        AddHandler ThumbGroup.EndRotate, AddressOf EndRotate
        AddHandler ThumbGroup.RotateCompleted, AddressOf RotateCompleted
        AddHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

    ''' <summary>
    ''' When deltagroup raises this event, this starts the staging point and the centeral point
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RotateThumb_DragStarted(ByVal sender As Object, ByVal e As DragStartedEventArgs) Handles Me.DragStarted
        ' Order matters here. Start and CenterPoint come only from the dragged thumb. The raise
        ' then makes each subscribed thumb store its current angle as the base for this drag.
        Me.BeginRotate()
        ThumbGroup.RaiseBeginRotate()
    End Sub

    ''' <summary>
    ''' provides rotation for grouped commands when user is rotating
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub RotateThumb_DragDelta(ByVal sender As Object, ByVal e As DragDeltaEventArgs) Handles Me.DragDelta
        Dim currentPosition As Point = Mouse.GetPosition(CurrentRoot)
        Dim curVector = Point.Subtract(currentPosition, CenterPoint)
        ' AngleBetween returns signed degrees from -180 to 180, measured from the drag start
        ' rather than the last delta. A start of (1, 0) and a current vector of (0, 1) give 90.
        ' For this reason ItemAngle stays fixed during the drag.
        DeltaAngle = Vector.AngleBetween(Start, curVector)

        ' EndRotate is raised on every delta, so the grouped items turn while the drag is in
        ' progress.
        ThumbGroup.RaiseEndRotate()
    End Sub

    ''' <summary>
    ''' When user stops draging, signal the dragComplete event, to occur
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub RotateThumb_DragCompleted(ByVal sender As Object, ByVal e As DragCompletedEventArgs) Handles Me.DragCompleted
        ThumbGroup.RaiseRotateCompleted()
    End Sub

    ''' <summary>
    ''' Sets the current item's angle when group rotates
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GroupRotateBeginRotate()
        ItemAngle = RotateTransform.Angle
    End Sub

    ''' <summary>
    ''' Sets the start and center point when an object is rotated.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BeginRotate()
        Dim item As FrameworkElement = TryCast(DataContext, FrameworkElement)
        If Not item Is Nothing Then
            Dim elementCenter = New Point(item.ActualWidth * item.RenderTransformOrigin.X, item.ActualHeight * item.RenderTransformOrigin.Y)
            CenterPoint = item.TranslatePoint(elementCenter, CurrentRoot)
            Dim startPosition As Point = Mouse.GetPosition(CurrentRoot)
            ValvivioMapThumb.Start = Point.Subtract(startPosition, CenterPoint)

        End If


    End Sub

    ''' <summary>
    ''' Sets the final point when an object is finished rotating
    ''' </summary>
    ''' <remarks>rotates objects that are being grouped</remarks>
    Private Sub EndRotate()
        'Apply rotation to the element
        Dim item As FrameworkElement = TryCast(DataContext, FrameworkElement)
        If Not item Is Nothing Then
            If CurrentRoot IsNot Nothing Then
                ' The delta is rounded to whole degrees. Snapping reuses the grid interval as a
                ' step in degrees. With interval 10, a base of 30 and a delta of 47.6, the angle
                ' becomes 78 and then 80.
                Dim newAngle As Double = ItemAngle + Math.Round(DeltaAngle, 0)

                If SnapToGrid Then
                    newAngle = Math.Round(newAngle / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                End If
                ' The angle is set absolutely on each delta, not added to the previous delta.
                RotateTransform.Angle = newAngle

                ' Refresh
                item.InvalidateMeasure()

                'If Checks to see if it is a placable map item and it contains a selected map item
                If item.GetType() Is GetType(PlaceableMapItem) AndAlso TryCast(item, PlaceableMapItem).SelectedItem IsNot Nothing AndAlso Not TypeOf TryCast(item, PlaceableMapItem).SelectedItem Is MapLabel Then
                    Dim selectedItem As FrameworkElement = DirectCast(TryCast(item, PlaceableMapItem).SelectedItem, FrameworkElement)
                    Dim roteContent As RotateTransform = TryCast(selectedItem.RenderTransform, RotateTransform)

                    If roteContent Is Nothing Then
                        roteContent = New RotateTransform(0)

                        selectedItem.RenderTransform = roteContent
                    End If

                    ' The selected content gets the same absolute angle about its own centre. A
                    ' MapLabel is left at its own angle.
                    roteContent.Angle = newAngle
                    selectedItem.RenderTransformOrigin = New Point(0.5, 0.5)

                    ' Refresh 
                    selectedItem.InvalidateMeasure()

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the current item angle
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RotateCompleted()
        ' Reads back the applied, possibly snapped, angle so the next drag starts from it.
        ItemAngle = RotateTransform.Angle
    End Sub

    ''' <summary>
    ''' Detaches the events for all grouped thumbs.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DetachGroupedThumbs()
        ' Removes every group handler, this one included. The Handles-wired drag handlers stay
        ' attached.
        RemoveHandler ThumbGroup.BeginRotate, AddressOf GroupRotateBeginRotate
        RemoveHandler ThumbGroup.EndRotate, AddressOf EndRotate
        RemoveHandler ThumbGroup.RotateCompleted, AddressOf RotateCompleted
        RemoveHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub
End Class
