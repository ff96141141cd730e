Imports System.Windows.Input

''' <summary>
''' The three mouse steps of drawing on a template: press, move and release. The map editor binds
''' them to MapCommands in the template's Receives list (MouseBinding's MouseAction).
''' </summary>
''' <remarks>
''' MouseBinding only takes System.Windows.Input.MouseAction values, and that enum knows clicks
''' only, so each step is named here by a distinct value of it. The template itself decides which
''' mouse event is which step; the bindings in Receives are never added to InputBindings.
''' </remarks>
Public NotInheritable Class MouseAction

    Public Shared ReadOnly LeftDown As System.Windows.Input.MouseAction = System.Windows.Input.MouseAction.LeftClick
    Public Shared ReadOnly LeftUp As System.Windows.Input.MouseAction = System.Windows.Input.MouseAction.LeftDoubleClick
    Public Shared ReadOnly MouseMove As System.Windows.Input.MouseAction = System.Windows.Input.MouseAction.None

    Private Sub New()
    End Sub

End Class

''' <summary>
''' Commands a template runs for its mouse steps; the template binds them to its own handlers.
''' </summary>
Public NotInheritable Class MapCommands

    ''' <summary>
    ''' Left button pressed: starts placing or drawing the item of the current mode.
    ''' </summary>
    Public Shared ReadOnly AdjustMouseDown As New RoutedCommand("AdjustMouseDown", GetType(MapCommands))

    ''' <summary>
    ''' Mouse moved: sizes the item being placed, or extends the line being drawn.
    ''' </summary>
    Public Shared ReadOnly AdjustMouseMove As New RoutedCommand("AdjustMouseMove", GetType(MapCommands))

    ''' <summary>
    ''' Left button released: ends the placement and records it for undo.
    ''' </summary>
    Public Shared ReadOnly DrawTemplateComplete As New RoutedCommand("DrawTemplateComplete", GetType(MapCommands))

    Private Sub New()
    End Sub

End Class
