''' <summary>
''' Holds one set of named interface colours, grouped into brand, chrome, text, surface and status
''' roles, along with the scheme and dark flag they belong to. Every member is a settable
''' auto-property with no logic, so all values come from whatever code fills an instance.
''' </summary>
Public NotInheritable Class Palette

    ''' <summary>
    ''' Nothing here derives colours from Scheme or IsDark, so the code that fills the palette must
    ''' keep them consistent.
    ''' </summary>
    Public Property Scheme As ColourScheme
    Public Property IsDark As Boolean

    ' --- Brand -------------------------------------------------------------
    Public Property Primary As Color
    Public Property PrimaryHover As Color
    Public Property PrimaryPressed As Color
    Public Property PrimarySoft As Color
    ''' <summary>
    ''' OnPrimary, HeaderFore and NavFore start as white; every other colour starts as Color.Empty
    ''' until assigned.
    ''' </summary>
    Public Property OnPrimary As Color = Color.White
    Public Property PrimaryDisabled As Color

    ' --- Chrome ------------------------------------------------------------
    Public Property HeaderBack As Color
    Public Property HeaderFore As Color = Color.White
    Public Property NavBack As Color
    Public Property NavFore As Color = Color.White
    Public Property NavMuted As Color
    Public Property NavSelected As Color
    Public Property TopBack As Color
    Public Property TopFore As Color

    ' --- Text --------------------------------------------------------------
    Public Property Ink As Color
    Public Property Muted As Color
    Public Property Faint As Color

    ' --- Surfaces ----------------------------------------------------------
    Public Property Border As Color
    Public Property GridLine As Color
    Public Property Canvas As Color
    Public Property Surface As Color
    Public Property SurfaceAlt As Color
    Public Property Pressed As Color
    Public Property InputBack As Color

    Public Property Link As Color

    ' --- Status ------------------------------------------------------------
    Public Property Danger As Color
    Public Property DangerSoft As Color
    Public Property DangerEdge As Color
    Public Property Success As Color
    Public Property SuccessSoft As Color
    Public Property Warning As Color
    Public Property WarningSoft As Color
    Public Property Disabled As Color

End Class
