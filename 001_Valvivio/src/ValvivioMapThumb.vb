' Provides a base Thumb with a SnapToGrid flag, rotation helpers and a lookup of resize handles.
' The helpers read only a RotateTransform set directly as RenderTransform; any other transform
' counts as no rotation.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Public MustInherit Class ValvivioMapThumb
    Inherits Thumb

    Public Shared ReadOnly SnapToGridProperty As DependencyProperty = DependencyProperty.Register("SnapToGrid", GetType(Boolean), GetType(ValvivioMapThumb), New UIPropertyMetadata(False))

    Public Event Delete As EventHandler

    Public Property SnapToGrid As Boolean
        Get
            Return GetValue(SnapToGridProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(SnapToGridProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' These Shared fields hold one value for every thumb of every subclass, not one per instance.
    ''' </summary>
    Protected Shared CenterPoint As Point
    Protected Shared Start As Vector
    Protected Shared DeltaAngle As Double

    Public Shared Function CorrectXYRotation(ByVal item As FrameworkElement, ByVal p As Point) As Point
        Dim rotate_transform = TryCast(item.RenderTransform, RotateTransform)
        If rotate_transform IsNot Nothing Then
            ' With a 90-degree RotateTransform centered at the origin, (10, 0) maps to (0, 10).
            p = rotate_transform.Transform(p)
        End If
        Return p
    End Function

    Public Shared Function RetrieveRotationAngle(ByVal item As FrameworkElement) As Double
        Dim rotate_transform = TryCast(item.RenderTransform, RotateTransform)

        If rotate_transform IsNot Nothing Then
            ' Converts degrees to radians, so 90 becomes about 1.5708.
            Return (rotate_transform.Angle * Math.PI) / 180
        Else
            Return 0
        End If
    End Function

    Public Function GetValvivioMapResizeThumbs(ByVal item As ValvivioMapThumb) As UIElementCollection
        ' item.DataContext must be a visual whose first child is a Grid. That Grid must hold a
        ' control named resizer whose applied template contains a Grid named resizeTemplateRoot,
        ' and any mismatch throws.
        Dim itemAsControl = CType(VisualTreeHelper.GetChild(item.DataContext, 0), Grid)
        Dim resizerBorder = DirectCast(itemAsControl.FindName("resizer"), Control)
        Dim itemTemplateGrid = CType(resizerBorder.Template.FindName("resizeTemplateRoot", resizerBorder), Grid)

        Return itemTemplateGrid.Children
    End Function

End Class
