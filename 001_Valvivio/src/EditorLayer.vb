''' <summary>
''' Numbered editor layers: device, background and text, in that order.
''' </summary>
Public Enum EditorLayer
    Device = 0
    Background = 1
    Text = 2
End Enum
