''' <summary>
''' Editor tool states, from no tool through drawing, shape and item placement to three selection
''' modes.
''' </summary>
Public Enum EditorMode
    None
    Pencil
    Bucket
    LineMode
    ContinuousLine
    DevicePlacement
    SquarePlacement
    CirclePlacement
    TrianglePlacement
    LabelPlacement
    MapLinkPlacement
    SelectDevices
    SelectBackground
    SelectTextElements
    PersonPhotoPlacement
    PhotoPlacement
    BarCodePlacement
End Enum
