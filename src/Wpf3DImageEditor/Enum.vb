' Defines enumerations naming callout positions, layer kinds and shape kinds.
Namespace Wpf3DImageEditor
Public Enum CalloutLocation
    None
    Left
    Bottom
    Right
End Enum

Public Enum LayerType
    Image
    Text
    Shape
End Enum

Public Enum ShapeObjectType
    Square
    Ellipse
    Arrow
End Enum

End Namespace
