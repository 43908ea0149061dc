' Five project template kinds; GameDevelopment is zero, the enum's default value.
Namespace Models.Enums
Public Enum ProjectTemplate
    GameDevelopment
    FilmTVProduction
    Animation
    MusicAlbum
    GeneralCreative
End Enum
End Namespace
