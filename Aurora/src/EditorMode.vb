''' <summary>
''' What a mouse action does on the map and card-template editors: select, place an item, or draw.
''' </summary>
Public Enum EditorMode
    None
    SelectDevices
    SelectBackground
    SelectTextElements
    DevicePlacement
    SquarePlacement
    CirclePlacement
    TrianglePlacement
    LabelPlacement
    MapLinkPlacement
    PersonPhotoPlacement
    PhotoPlacement
    BarCodePlacement
    Pencil
    LineMode
    ContinuousLine
    Bucket
End Enum
