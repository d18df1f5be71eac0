''' <summary>
''' Lists the fixed choices for interface language, footer button style, status chip state and
''' colour scheme, each with explicit integer values.
''' </summary>
Public Enum AppLanguage As Integer
    English = 0
    French = 1
    German = 2
    Italian = 3
    Spanish = 4
End Enum

Public Enum ButtonKind As Integer
    Primary = 0
    Secondary = 1
    Ghost = 2
    Danger = 3
    OnDark = 4
End Enum

Public Enum ChipState As Integer
    Neutral = 0
    Good = 1
    Warning = 2
    Bad = 3
End Enum

Public Enum ColourScheme As Integer
    Light = 0
    Dark = 1
    Blue = 2
End Enum
