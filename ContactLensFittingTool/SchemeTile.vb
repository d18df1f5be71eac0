''' <summary>
''' One colour-scheme tile. Paints a small thumbnail of a dialog using
''' the colours its <see cref="ColourScheme"/> maps to, so the
''' user can preview a scheme before switching. The selected tile is
''' drawn with a primary ring.
''' </summary>
Public NotInheritable Class SchemeTile
    Inherits Control

    ''' <summary>
    ''' Assigned only in the constructor; OnPaint turns it into a palette through Theme.PaletteFor.
    ''' </summary>
    Private _Scheme As ColourScheme
    ''' <summary>
    ''' Used both as the caption text and as the accessible name.
    ''' </summary>
    Private ReadOnly _name As String
    ''' <summary>
    ''' Selection and hover only choose the border colour and the caption form; each change
    ''' repaints.
    ''' </summary>
    Private _selected As Boolean
    Private _hover As Boolean

    Public ReadOnly Property Scheme() As ColourScheme
        Get
            Return _Scheme
        End Get
    End Property

    ''' <summary>
    ''' Any value other than Dark or Blue falls through to the translated "Light" label.
    ''' </summary>
    Public Shared Function SchemeName(ByVal s As ColourScheme) As String
        Select Case s
            Case ColourScheme.Dark
                Return Lang.Tr("Dark")

            Case ColourScheme.Blue
                Return Lang.Tr("Blue")

            Case Else
                Return Lang.Tr("Light")
        End Select
    End Function

    Public Sub New(ByVal scheme As ColourScheme, ByVal name As String)
        _Scheme = scheme
        _name = name

        ' UserPaint with AllPaintingInWmPaint and double buffering leaves all drawing to OnPaint
        ' without flicker, ResizeRedraw repaints the whole tile on resize, and Selectable lets it
        ' take focus.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
            ControlStyles.ResizeRedraw Or
            ControlStyles.UserPaint Or
            ControlStyles.OptimizedDoubleBuffer Or
            ControlStyles.Selectable, True)

        ' Fixed tile size in pixels; the paint code splits it into a rounded preview card on top
        ' and a caption strip of 30 logical units at the bottom.
        Size = New Size(176, 150)
        Cursor = Cursors.Hand
        TabStop = True
        Font = Theme.StrongFont
        AccessibleName = name
        ' Reported as a radio button, but this setter changes only this tile, so clearing the
        ' other tiles is up to the caller.
        AccessibleRole = AccessibleRole.RadioButton
    End Sub

    Public Property Selected() As Boolean
        Get
            Return _selected
        End Get
        Set(ByVal value As Boolean)
            ' Invalidate is needed so the ring and caption icon update at once.
            _selected = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        _hover = True
        Invalidate()
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        _hover = False
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    ''' <summary>
    ''' Repaint on focus changes so the focus rectangle drawn at the end of OnPaint appears or
    ''' disappears.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        Invalidate()
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        Invalidate()
        MyBase.OnLostFocus(e)
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        ' Space raises Click so keyboard users can choose a tile the same way as with the mouse.
        If e.KeyCode = Keys.Space Then
            OnClick(EventArgs.Empty)
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        ' Clearing with the colour behind the control lets the area outside the rounded corners
        ' blend into the parent.
        g.Clear(Theme.BackgroundBehind(Me))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim p As Palette = Theme.PaletteFor(Scheme)
        ' The footer scales with DPI; at 100% it is 30, so the card is 172 by 116 starting at 1.5.
        Dim footerHeight As Integer = LogicalToDeviceUnits(30)
        Dim card As New RectangleF(1.5F, 1.5F, Width - 4, Height - footerHeight - 4)
        ' Precedence is selected, then hover, then the plain border.
        Dim borderColour As Color = If(_selected, Theme.Primary, If(_hover, Theme.Muted, Theme.Border))
        Using path As Drawing2D.GraphicsPath = Theme.RoundedRect(card, LogicalToDeviceUnits(8))
            Using canvasBrush As New SolidBrush(p.Canvas)
                g.FillPath(canvasBrush, path)
            End Using
            ' Clipping to the rounded path keeps the square preview shapes inside the card's
            ' corners.
            g.SetClip(path)
            ' Draw a stylised mini-preview of a dialog to show what a
            ' screen will look like in this scheme.
            Dim inner As Rectangle = Rectangle.Round(card)
            ' The header takes a fifth of the card: 116 high gives CInt(23.2) = 23.
            Dim headerH As Integer = CInt(inner.Height * 0.2)
            Using brush As New SolidBrush(p.HeaderBack)
                g.FillRectangle(brush, inner.X, inner.Y, inner.Width, headerH)
            End Using
            Using brush As New SolidBrush(p.HeaderFore)
                ' A 4 pixel bar centred in the header stands in for a title.
                g.FillRectangle(brush, inner.X + 10, inner.Y + headerH \ 2 - 2, CInt(inner.Width * 0.35), 4)
            End Using
            ' The sidebar is 40% of the width, so 172 gives 69.
            Dim sidebar As New Rectangle(inner.X, inner.Y + headerH, CInt(inner.Width * 0.4), inner.Height - headerH)
            Using brush As New SolidBrush(p.Surface)
                g.FillRectangle(brush, sidebar)
            End Using
            Using pen As New Pen(p.Border)
                g.DrawLine(pen, sidebar.Right, sidebar.Top, sidebar.Right, sidebar.Bottom)
            End Using
            ' Four placeholder rows 14 pixels apart. Row 1 gets a highlight like a chosen item,
            ' and bar widths shrink from 70% to 46% of the sidebar.
            For i As Integer = 0 To 3
                Dim rowY As Integer = sidebar.Y + 10 + i * 14
                If i = 1 Then
                    Using brush As New SolidBrush(p.PrimarySoft)
                        g.FillRectangle(brush, sidebar.X + 4, rowY - 4, sidebar.Width - 8, 12)
                    End Using
                End If
                Using brush As New SolidBrush(If(i = 0, p.Ink, p.Muted))
                    g.FillRectangle(brush, sidebar.X + 8, rowY, CInt(sidebar.Width * (0.7 - i * 0.08)), 3)
                End Using
            Next
            ' The content panel is inset 10 pixels from the sidebar and the card edges, so 172
            ' wide leaves 174 - 71 - 20 = 83.
            Dim content As New Rectangle(sidebar.Right + 10, inner.Y + headerH + 10,
                inner.Right - sidebar.Right - 20, inner.Height - headerH - 20)
            Using brush As New SolidBrush(p.Surface)
                Using pen As New Pen(p.Border)
                    g.FillRectangle(brush, content)
                    g.DrawRectangle(pen, content)
                End Using
            End Using
            Using brush As New SolidBrush(p.Ink)
                g.FillRectangle(brush, content.X + 8, content.Y + 9, CInt(content.Width * 0.6), 4)
            End Using
            Using brush As New SolidBrush(p.Muted)
                g.FillRectangle(brush, content.X + 8, content.Y + 20, CInt(content.Width * 0.75), 3)
                g.FillRectangle(brush, content.X + 8, content.Y + 28, CInt(content.Width * 0.5), 3)
            End Using
            ' The mock button sits 20 pixels above the panel's bottom and is half its width.
            Using buttonPath As Drawing2D.GraphicsPath = Theme.RoundedRect(
                    New RectangleF(content.X + 8, content.Bottom - 20, content.Width * 0.5F, 12.0F), 4.0F)
                Using brush As New SolidBrush(p.Primary)
                    g.FillPath(brush, buttonPath)
                End Using
            End Using
            ' The clip must be reset before stroking, or the outer half of the border would be cut
            ' off.
            g.ResetClip()
            ' A 3 pixel ring centred on a path inset by 1.5 reaches exactly to the control edge.
            Using pen As New Pen(borderColour, If(_selected, 3.0F, 1.0F))
                g.DrawPath(pen, path)
            End Using
        End Using

        ' Caption (icon + name when selected, name only otherwise).
        Dim label As New Rectangle(0, Height - footerHeight, Width, footerHeight)
        ' The check icon appears only when the tile is selected and an icon font exists; otherwise
        ' the name is simply centred.
        If _selected AndAlso Not Theme.IconFont Is Nothing Then
            ' Measuring the icon with a trailing space builds the gap into its width, and startX
            ' centres the icon and name as one block.
            Dim iconSize As Size = TextRenderer.MeasureText(g, Theme.IconAccept & " ", Theme.IconFont)
            Dim nameSize As Size = TextRenderer.MeasureText(g, _name, Font)
            Dim startX As Integer = (Width - iconSize.Width - nameSize.Width) \ 2
            TextRenderer.DrawText(g, Theme.IconAccept, Theme.IconFont,
                New Rectangle(startX, label.Y, iconSize.Width, footerHeight), Theme.Primary,
                TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            ' The extra 4 pixels keep the name from clipping, since this call keeps TextRenderer's
            ' default padding.
            TextRenderer.DrawText(g, _name, Font,
                New Rectangle(startX + iconSize.Width, label.Y, nameSize.Width + 4, footerHeight), Theme.Ink,
                TextFormatFlags.VerticalCenter)
        Else
            TextRenderer.DrawText(g, _name, Font, label, Theme.Ink,
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End If
        ' The focus rectangle frames only the caption and shows only when focus cues are on.
        If Focused AndAlso ShowFocusCues Then
            ControlPaint.DrawFocusRectangle(g, New Rectangle(2, Height - footerHeight + 2, Width - 4, footerHeight - 4))
        End If
    End Sub
End Class
