' Draws a small lens-orientation symbol, a tinted circle with an axis mark rotated by Rotation
' degrees, as a passive control that takes no focus. Setting Rotation stores the angle, refreshes
' the accessible description from Fitting.Rotation and repaints. OnPaint draws in layers: it
' clears to the background behind the control, then draws dashed guides, then the lens disc and
' outline. Last it rotates the Graphics about the centre to draw the cross and ticks, then puts
' the transform back.
Imports System.Drawing.Drawing2D

Public Class LensOrientationView
    Inherits Control

    Private _rotation As Integer

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
        Size = New Size(48, 38)
        AccessibleRole = AccessibleRole.Graphic
    End Sub

    ''' <summary>Rotation in degrees, clockwise.</summary>
    Public Property Rotation As Integer
        Get
            Return _rotation
        End Get
        Set
            ' Only a real change updates the accessible text and repaints, so setting the same
            ' angle again costs nothing.
            If Value <> _rotation Then
                _rotation = Value
                AccessibleDescription = Fitting.Rotation(Value)
                Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        Dim p = Theme.Current
        g.Clear(Theme.BackgroundBehind(Me))
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' The lens diameter is the shorter side less a 4-pixel margin. At the default 48×38 this
        ' gives d = 34 and r = 17. At d ≤ 8 only the cleared background shows.
        Dim d = Math.Min(Width, Height) - 4
        If d <= 8 Then Return

        Dim cx = Width / 2.0F
        Dim cy = Height / 2.0F
        Dim r = d / 2.0F

        ' Faint dashed guide-lines first, beneath the lens.
        Dim grid As New Pen(Color.FromArgb(110, p.Muted), 1.0F) With {.DashStyle = DashStyle.Dash}
        Using grid
            g.DrawLine(grid, cx, cy - r, cx, cy + r)
            g.DrawLine(grid, cx - r, cy, cx + r, cy)
        End Using

        Dim lensColour = Color.FromArgb(If(p.IsDark, 50, 40), 79, 160, 214)
        ' Stroke widths scale with the diameter but never fall below 1. For d = 34 the outline is
        ' 34/28 ≈ 1.21.
        Using fill = New SolidBrush(lensColour),
              outline = New Pen(p.Ink, Math.Max(1.0F, d / 28.0F))
            g.FillEllipse(fill, cx - r, cy - r, d, d)
            g.DrawEllipse(outline, cx - r, cy - r, d, d)
        End Using

        ' Axis mark, rotated by the axis: a cross through the centre plus three
        ' ticks.  At 0 it draws in the ink colour, otherwise in the primary colour.
        Dim original = g.Save()
        ' Translating to the centre before rotating makes the rotation pivot on the lens centre
        ' rather than the control's corner.
        g.TranslateTransform(cx, cy)
        g.RotateTransform(_rotation)
        Dim axis = If(_rotation = 0, p.Ink, p.Primary)
        Using spine = New Pen(axis, Math.Max(1.0F, d / 22.0F))
            g.DrawLine(spine, 0, -r * 0.85F, 0, r * 0.85F)
            g.DrawLine(spine, -r * 0.85F, 0, r * 0.85F, 0)
        End Using
        Using tick = New Pen(axis, Math.Max(1.5F, d / 14.0F))
            ' The ticks sit at 78°, 90° and 102° in the rotated frame. With y pointing down, 90°
            ' is straight below the centre, so they cluster at one end of the spine, running from
            ' 0.62r to 0.95r.
            For Each a As Single In {-12, 0, 12}
                Dim ang = (90 + a) * Math.PI / 180.0
                g.DrawLine(tick, CSng(Math.Cos(ang) * r * 0.62), CSng(Math.Sin(ang) * r * 0.62),
                           CSng(Math.Cos(ang) * r * 0.95), CSng(Math.Sin(ang) * r * 0.95))
            Next
        End Using
        ' Restoring the saved state removes the translate and rotate from the Graphics the paint
        ' event supplied.
        g.Restore(original)
    End Sub

End Class
