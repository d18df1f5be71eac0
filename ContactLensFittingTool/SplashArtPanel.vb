''' <summary>A passive control that shows the splash art, as the About dialog does.</summary>
Public Class SplashArtPanel
    Inherits Control

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
        Size = SplashArt.LogicalSize
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        SplashArt.Draw(e.Graphics, ClientRectangle)
    End Sub

End Class
