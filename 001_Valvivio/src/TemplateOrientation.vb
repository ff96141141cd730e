''' <summary>
''' Template orientation: Landscape is zero and Portriat is one.
''' </summary>
Public Enum TemplateOrientation
    Landscape = 0
    Portriat = 1
End Enum
