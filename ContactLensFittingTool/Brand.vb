Imports System.Drawing.Drawing2D

'==========================================================================================
' Brand
' ---------------------------------------------------------------------------------------
' The corporate palette. These brand colors stay FIXED in both light and dark themes --
' they are the corporate identity, not theme chrome -- so they live in plain constants
' here rather than on Palette.
'
'   Blue / LightBlue / Charcoal / Navy  -- the four brand hexes. Named for the draw: every
'     role (logo accent, brand block, button fill, heading ink) is a particular choice among
'     these, deliberately decided per use site.
'   NavySubtitle  -- the light-blue "CL Fitting Tool application" caption set beneath the
'     title on the navy brand block.
'
' Accent() tracks the active palette: the action blue on a light surface, the lighter step
' on a dark one, where the medium blue sinks into black and loses contrast.
'==========================================================================================
Public NotInheritable Class Brand
    ''' <summary>
    ''' Shared ReadOnly rather than Const because a VB Const cannot hold a Color structure.
    ''' </summary>
    Public Shared ReadOnly Blue As Color = Color.FromArgb(&H29, &H69, &HB3)
    Public Shared ReadOnly LightBlue As Color = Color.FromArgb(&H4F, &H8C, &HCB)
    Public Shared ReadOnly Charcoal As Color = Color.FromArgb(&H41, &H41, &H43)
    Public Shared ReadOnly Navy As Color = Color.FromArgb(&H1B, &H48, &H84)
    Public Shared ReadOnly NavySubtitle As Color = Color.FromArgb(&HCD, &HDE, &HF2)

    ''' <summary>
    ''' The private constructor, together with NotInheritable, leaves the class as a holder of
    ''' shared members only.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' This is evaluated on each call rather than cached, so a theme switch shows on the next
    ''' repaint. On a light theme it returns Brand.Blue itself.
    ''' </summary>
    Public Shared Function Accent() As Color
        Return If(Theme.Current.IsDark, Color.FromArgb(&H80, &HB0, &HE6), Blue)
    End Function
End Class
