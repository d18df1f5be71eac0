''' <summary>
''' The bar across the top of the main window: a small badge with the heading beside it and a
''' muted line beneath, and at the right the controls and chips the host adds, in that order.
''' A click on the heading raises HeadingClicked.
''' </summary>
Public Class TopBar
    Inherits Control

    Private ReadOnly _right As New FlowLayoutPanel
    Private _heading As String = ""
    Private _subheading As String = ""
    Private _badge As String = ""
    Private _badgeColour As Color
    ''' <summary>
    ''' Where the badge and heading were last painted; a click inside it raises HeadingClicked.
    ''' </summary>
    Private _headingRect As Rectangle

    Public Event HeadingClicked As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.Selectable, False)
        Dock = DockStyle.Top
        Height = 56
        TabStop = False

        _right.Dock = DockStyle.Right
        _right.AutoSize = True
        _right.AutoSizeMode = AutoSizeMode.GrowAndShrink
        _right.WrapContents = False
        _right.Padding = New Padding(0, 10, 12, 0)
        _right.BackColor = Theme.Current.TopBack
        Controls.Add(_right)
    End Sub

    ''' <summary>Sets the heading, the line beneath it and the badge before them.</summary>
    Public Sub SetHeading(heading As String, subheading As String, badge As String, badgeColour As Color)
        _heading = heading
        _subheading = subheading
        _badge = badge
        _badgeColour = badgeColour
        Invalidate()
    End Sub

    ''' <summary>Adds a control at the right, after those already added.</summary>
    Public Sub AddControl(control As Control)
        _right.Controls.Add(control)
    End Sub

    ''' <summary>Adds a status chip at the right, after the controls already added.</summary>
    Public Sub AddChip(chip As StatusChip)
        _right.Controls.Add(chip)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        If _headingRect.Contains(e.Location) Then RaiseEvent HeadingClicked(Me, EventArgs.Empty)
        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        Cursor = If(_headingRect.Contains(e.Location), Cursors.Hand, Cursors.Default)
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = Theme.Current
        Dim g = e.Graphics
        g.Clear(p.TopBack)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using pen As New Pen(p.Border)
            ' A one-pixel line along the bottom edge sets the bar off from the page.
            g.DrawLine(pen, 0, Height - 1, Width, Height - 1)
        End Using

        Dim x = LogicalToDeviceUnits(20)
        Dim badgeSize = TextRenderer.MeasureText(_badge, Theme.StrongFont)
        Dim badge As New Rectangle(x, (Height - LogicalToDeviceUnits(26)) \ 2,
                                   badgeSize.Width + LogicalToDeviceUnits(12), LogicalToDeviceUnits(26))
        If _badge <> "" Then
            Using path = Theme.RoundedRect(badge, LogicalToDeviceUnits(6)), b As New SolidBrush(_badgeColour)
                g.FillPath(b, path)
            End Using
            TextRenderer.DrawText(g, _badge, Theme.StrongFont, badge, Color.White,
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            x = badge.Right + LogicalToDeviceUnits(12)
        End If

        ' The heading sits above the middle and the muted line below it; both stop short of the
        ' controls at the right.
        Dim textWidth = Math.Max(0, _right.Left - x - LogicalToDeviceUnits(12))
        Dim half = Height \ 2
        Dim headingSize = TextRenderer.MeasureText(_heading, Theme.SectionFont)
        TextRenderer.DrawText(g, _heading, Theme.SectionFont, New Rectangle(x, 0, textWidth, half + 2), p.TopFore,
            TextFormatFlags.Left Or TextFormatFlags.Bottom Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
        TextRenderer.DrawText(g, _subheading, Theme.SmallFont, New Rectangle(x, half + 2, textWidth, half - 2), p.Muted,
            TextFormatFlags.Left Or TextFormatFlags.Top Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
        _headingRect = New Rectangle(badge.X, 0, x - badge.X + Math.Min(textWidth, headingSize.Width), Height)
    End Sub

End Class
