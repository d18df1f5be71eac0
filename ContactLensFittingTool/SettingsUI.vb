' Two self-painted pieces of a settings page: a bordered card that stacks field groups in a single
' fixed-width column, and a nav entry that paints its own hover, selection and focus states. The
' nav entry never changes its own Selected flag; the host sets it, typically from the entry's
' Click event. Click arrives both from the mouse and from Space or Enter, so one handler covers
' both. Colors come from Theme; the card reads its background once at construction, and the entry
' reads its colors on every paint.
Imports System.ComponentModel

'==========================================================================================
' SettingsCard — a plain surface card for a group of fields, outlined by a one-pixel
' border.
'==========================================================================================
Public Class SettingsCard
    Inherits TableLayoutPanel

    ''' <summary>
    ''' contentWidth fixes the only column in pixels, and GrowAndShrink sizes the card around it, so
    ''' the default card is about 612 + 24 + 24 = 660 wide. Its height follows the rows that are
    ''' added.
    ''' </summary>
    Public Sub New(Optional contentWidth As Integer = 612)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
        ColumnCount = 1
        ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, contentWidth))
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        BackColor = Theme.Surface
        Padding = New Padding(24, 18, 24, 12)
        Margin = New Padding(0, 0, 0, 14)
    End Sub

    ''' <summary>
    ''' The base paint fills the background first. Width - 1 and Height - 1 are used because a
    ''' one-pixel pen draws one pixel past the given size, so this keeps the right and bottom edges
    ''' visible.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Pen(Theme.Border)
            e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
        End Using
    End Sub
End Class


'==========================================================================================
' SettingsNavItem — one entry in the settings left nav. Owns its full paint so the section
' list can be clicked and keyboard-activated, with the selected entry carrying a left
' accent bar.
'==========================================================================================
Public Class SettingsNavItem
    Inherits Control

    Private ReadOnly _glyph As String
    Private _selected As Boolean
    Private _hover As Boolean

    Public Sub New(text As String, glyph As String)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.Selectable Or ControlStyles.ResizeRedraw, True)
        Me.Text = text
        _glyph = glyph
        Font = Theme.BodyFont
        Cursor = Cursors.Hand
        TabStop = True
        AccessibleName = text
        AccessibleRole = AccessibleRole.PageTab
    End Sub

    Public Property Selected As Boolean
        Get
            Return _selected
        End Get
        Set(value As Boolean)
            ' This always repaints, even when the value is unchanged. Entries hold no reference to
            ' one another, so the host must clear the previous entry itself.
            _selected = value
            Invalidate()
        End Set
    End Property

    ' Space / Enter activate the item like a click (see OnKeyDown); Space does not
    ' surface a Click on its own.
    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True : Invalidate() : MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = False : Invalidate() : MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        Invalidate() : MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        Invalidate() : MyBase.OnLostFocus(e)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' OnClick raises Click, so keyboard activation reaches the same handler as the mouse. The
        ' key still goes to the base afterwards, so KeyDown subscribers see it too.
        If e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter Then OnClick(EventArgs.Empty)
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ' Clearing to the color behind the control lets the rounded corners blend into the parent
        ' instead of showing square edges.
        g.Clear(Theme.BackgroundBehind(Me))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' The half-pixel offset keeps the antialiased rounded outline inside the client area.
        Dim r As New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F)
        If _selected OrElse _hover Then
            Using path = Theme.RoundedRect(r, LogicalToDeviceUnits(6))
                Using b As New SolidBrush(If(_selected, Theme.PrimarySoft, Theme.Canvas))
                    g.FillPath(b, path)
                End Using
            End Using
        End If
        If _selected Then
            ' The bar is centered and 16 logical units shorter than the item. At 96 DPI, a
            ' 40-pixel item gets a 24-pixel bar starting at y = 8.
            Dim h = Height - LogicalToDeviceUnits(16)
            Using bar = Theme.RoundedRect(New RectangleF(LogicalToDeviceUnits(2), (Height - h) / 2.0F, LogicalToDeviceUnits(3), h), 1.5F)
                Using b As New SolidBrush(Theme.Primary)
                    g.FillPath(b, bar)
                End Using
            End Using
        End If
        Dim tx = LogicalToDeviceUnits(14)
        Dim fore As Color = If(_selected, Theme.Primary, Theme.Ink)
        ' With no icon font or no glyph, the label starts at 14 units; otherwise it shifts 30
        ' units right of the icon.
        If Theme.IconFont IsNot Nothing AndAlso _glyph <> "" Then
            TextRenderer.DrawText(g, _glyph, Theme.IconFont, New Rectangle(tx, 0, LogicalToDeviceUnits(22), Height),
                                  fore, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            tx += LogicalToDeviceUnits(30)
        End If
        TextRenderer.DrawText(g, Text, If(_selected, Theme.StrongFont, Font),
                              New Rectangle(tx, 0, Width - tx - LogicalToDeviceUnits(6), Height),
                              fore, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
        ' The dotted ring is drawn only when Windows says focus cues should show, typically after
        ' keyboard navigation.
        If Focused AndAlso ShowFocusCues Then
            Using pen As New Pen(Theme.Primary, 1) With {.DashStyle = Drawing2D.DashStyle.Dot}
                g.DrawRectangle(pen, 1, 1, Width - 3, Height - 3)
            End Using
        End If
    End Sub
End Class
