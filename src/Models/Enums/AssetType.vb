' Ten asset categories; Other is last, with the highest value, nine.
Namespace Models.Enums
Public Enum AssetType
    ConceptArt
    Model3D
    Texture
    Sprite
    Audio
    Video
    Script
    Document
    Font
    Other
End Enum
End Namespace
