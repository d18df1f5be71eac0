Imports System.Drawing.Drawing2D

''' <summary>
''' A flat, read-only display of a value on a rounded tile.  Purely passive:
''' it takes no focus and handles no input.
''' </summary>
Public Class ValueTile
    Inherits Control

    ''' <summary>Text colour of the value; <see cref="Color.Empty"/> is the palette ink.</summary>
    Public Property ValueColour As Color = Color.Empty

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        ' Passive display: it is never selected or tabbed to.
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
        Font = New Font("Segoe UI Semibold", 11.0F)
        Size = New Size(96, 38)
        AccessibleRole = AccessibleRole.StaticText
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' Keeps the accessible description matched to the shown text.
        AccessibleDescription = Text
        Invalidate()
    End Sub

    '''<summary>Sets text and (optionally) colour in one repaint.</summary>
    Public Sub SetValue(text As String, Optional colour As Color = Nothing)
        ' An omitted colour is Color.Empty, so it resets the value to the palette ink.
        ValueColour = colour
        Me.Text = text
        ' Text-only repaints happen in OnTextChanged. This call also covers a change of colour
        ' alone.
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        Dim p = Theme.Current
        ' Clears the corners outside the rounded tile to the background behind it.
        g.Clear(Theme.BackgroundBehind(Me))
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using path = Theme.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F),
                                       LogicalToDeviceUnits(6))
            Using b = New SolidBrush(p.SurfaceAlt)
                g.FillPath(b, path)
            End Using
        End Using
        TextRenderer.DrawText(g, Text, Font, ClientRectangle,
                              If(ValueColour.IsEmpty, p.Ink, ValueColour),
                              TextFormatFlags.HorizontalCenter Or
                              TextFormatFlags.VerticalCenter Or
                              TextFormatFlags.NoPrefix)
    End Sub

End Class
