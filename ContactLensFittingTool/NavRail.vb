Imports System.ComponentModel
Imports System.Drawing.Drawing2D

'==========================================================================================
' NavRail
' ---------------------------------------------------------------------------------------
' The primary vertical navigation (the App Bar, docked left). A pure NAVIGATION control —
' it only knows about section ids and glyphs. The host wires ItemClicked and owns what a
' selection DOES (swapping pages / driving the module); the rail itself has no knowledge
' of pages or modules, matching the original "controls signal, the form drives" design.
'
' The page sections sit in the upper group (AddItem(atBottom:=False), in order); the
' device + singular actions (camera / calibration / disconnect / Print) sit in the lower
' group (AtBottom:=True), which stacks above the bottom edge. The toggle BUTTON pins to
' the very bottom and flips between two states:
'   expanded:  glyph + text labels, full width (ExpandedWidth)
'   collapsed: glyphs only, narrow (CollapsedWidth)
' There is no hamburger row — the toggle owns the bottom-left corner.
'
' Above the toggle, the company logo (set via the Logo property; the image is the host's)
' is drawn inside a rounded, white panel — bigger when expanded, a thin width-slice badge
' when collapsed. The logo is optional.
'==========================================================================================
Public Class NavRail
    Inherits Control

    ''' <summary>
    ''' These are logical widths. The Collapsed setter scales them to device pixels with
    ''' LogicalToDeviceUnits.
    ''' </summary>
    Public Const ExpandedWidth As Integer = 216
    Public Const CollapsedWidth As Integer = 60

    Public Event ItemClicked(sender As Object, id As String)
    Public Event CollapsedChanged As EventHandler

    Private ReadOnly _items As New List(Of NavItem)
    Private ReadOnly _tip As New ToolTip()
    ''' <summary>
    ''' No item carries the selected tint until the host assigns SelectedId.
    ''' </summary>
    Private _selectedId As String = ""
    Private _hover As NavItem
    Private _collapsed As Boolean
    Private _logo As Image
    ''' <summary>
    ''' This remembers which item the tooltip text was last set for, so SetToolTip runs only
    ''' when the pointer crosses into a different item, not on every mouse move.
    ''' </summary>
    Private _tipItem As NavItem

    ' The wordmark beside the tool mark at the top of the rail.
    Public Property MarkTitle As String = "CL Fitting"

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        ' The rail is not selectable and has no tab stop, so clicking it never takes keyboard
        ' focus from the page the host shows.
        SetStyle(ControlStyles.Selectable, False)
        Dock = DockStyle.Left
        Width = ExpandedWidth
        Font = Theme.StrongFont
        TabStop = False
    End Sub

    ''' <summary>The company logo drawn above the toggle; nothing when unset. The
    ''' image is owned by the host (and theme-keyed by it).</summary>
    Public Property Logo As Image
        Get
            Return _logo
        End Get
        Set(value As Image)
            _logo = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Registers a navigable section. <paramref name="id"/> is the stable key the host maps
    ''' to a page section; <paramref name="glyph"/> is the single Segoe Fluent Icon character.
    ''' <paramref name="atBottom"/> pins the item to the bottom rail (the singular actions —
    ''' camera / calibration / disconnect); it stacks above the toggle button. The
    ''' actions default false, so they pack at the top, right under the page sections.
    ''' <paramref name="isCommand"/> marks it a one-shot ACTION rather than a switchable
    ''' page: it never draws the "selected" highlight, so firing it doesn't masquerade as
    ''' navigating (the camera / calibration actions; the page sections are navigation and
    ''' stay selectable).
    ''' </summary>
    Public Function AddItem(id As String, text As String, glyph As String,
                            Optional atBottom As Boolean = False,
                            Optional isCommand As Boolean = False) As NavItem
        ' Duplicate ids are not rejected. Item() and SetEnabled act on the first match only,
        ' while every non-command item with the selected id is painted as selected.
        Dim item As New NavItem() With {.Id = id, .Text = text, .Glyph = glyph,
                                        .AtBottom = atBottom, .IsCommand = isCommand}
        _items.Add(item)
        ' Bounds stay empty until the next paint, because LayoutItems runs only from OnPaint.
        ' Until then, hit-testing finds nothing.
        Invalidate()
        Return item
    End Function

    Public Function Item(id As String) As NavItem
        ' Returns Nothing for an unknown id, and SetEnabled relies on that to ignore it.
        Return _items.FirstOrDefault(Function(i) i.Id = id)
    End Function

    ''' <summary>Gates an action item's availability (and so its repaint and click
    ''' suppression) on non-modal state — the camera action while a capture runs, the
    ''' calibration action while measuring.</summary>
    Public Sub SetEnabled(id As String, enabled As Boolean)
        Dim item = Me.Item(id)
        ' Repeated calls with an unchanged state cause no repaint.
        If item IsNot Nothing AndAlso item.Enabled <> enabled Then
            item.Enabled = enabled
            Invalidate()
        End If
    End Sub

    Public Property SelectedId As String
        Get
            Return _selectedId
        End Get
        Set(value As String)
            ' There is no change check and no event, so setting this from an ItemClicked
            ' handler only repaints. An id with no matching item clears the highlight.
            _selectedId = value
            Invalidate()
        End Set
    End Property

    Public Property Collapsed As Boolean
        Get
            Return _collapsed
        End Get
        Set(value As Boolean)
            ' With this guard, CollapsedChanged fires only on a real change, and re-assigning
            ' the same value neither resizes nor repaints.
            If _collapsed = value Then Return
            _collapsed = value
            ' The width changes before the event is raised, so CollapsedChanged handlers
            ' already see the new width.
            Width = LogicalToDeviceUnits(If(value, CollapsedWidth, ExpandedWidth))
            Invalidate()
            RaiseEvent CollapsedChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        ' Disabling the whole rail dims every item and suppresses hover tints, so a repaint is
        ' needed. The per-item Enabled flag is separate.
        Invalidate()
        MyBase.OnEnabledChanged(e)
    End Sub

    ' DPI-scaled layout constants.
    Private ReadOnly Property ItemHeight As Integer
        Get
            ' Rows are 44 logical px, with a 2 px gap, so each row advances by 46 logical px.
            Return LogicalToDeviceUnits(44)
        End Get
    End Property

    Private ReadOnly Property TopArea As Integer
        Get
            Return LogicalToDeviceUnits(72)
        End Get
    End Property

    ' The toggle owns the true bottom-left corner: a compact square at the rail's bottom edge.
    Private ReadOnly Property ToggleRect As Rectangle
        Get
            ' The toggle is 40 x 36 logical px. At 100% DPI with Height 700 it spans y 656 to
            ' 692.
            Return New Rectangle(LogicalToDeviceUnits(10),
                                 Height - LogicalToDeviceUnits(44),
                                 LogicalToDeviceUnits(40),
                                 LogicalToDeviceUnits(36))
        End Get
    End Property

    ' DPI-aware layout: the page sections sit under the tool-mark block, in their registered
    ' order; the singular action items stack near the bottom edge, above the toggle button.
    Private Sub LayoutItems()
        ' With pad on both sides, an expanded item at 100% DPI is 216 - 16 = 200 px wide.
        Dim pad As Integer = LogicalToDeviceUnits(8)
        Dim y As Integer = TopArea
        For Each item As NavItem In _items.Where(Function(x) Not x.AtBottom)
            item.Bounds = New Rectangle(pad, y, Width - pad * 2, ItemHeight)
            y += ItemHeight + LogicalToDeviceUnits(2)
        Next
        ' Bottom block sits above the toggle row, just above the logo panel (when a logo
        ' is set), so the last action hugs the logo.
        Dim bottoms = _items.Where(Function(x) x.AtBottom).ToList()
        ' Example at 100% DPI, Height 700, expanded, logo set, three bottom items: 700 - 52 -
        ' 96 - 3*46 = 414. The items sit at 414, 460 and 506, so the last ends at 550, above
        ' the panel at 568.
        Dim yb As Integer = Height - LogicalToDeviceUnits(52) - LogoPanelSpace - bottoms.Count * (ItemHeight + LogicalToDeviceUnits(2))
        For Each item As NavItem In bottoms
            item.Bounds = New Rectangle(pad, yb, Width - pad * 2, ItemHeight)
            yb += ItemHeight + LogicalToDeviceUnits(2)
        Next
    End Sub

    ' The logo panel's height shrinks with the rail while keeping the logo's proportion.
    Private ReadOnly Property LogoPanelHeight As Integer
        Get
            ' This is 0 without a logo, so LogoPanelSpace is also 0 and the bottom items drop
            ' down toward the toggle.
            Return If(_logo Is Nothing, 0, LogicalToDeviceUnits(If(_collapsed, 58, 80)))
        End Get
    End Property

    ' The vertical footprint the logo panel occupies above the toggle row — the bottom item
    ' stack defers by this so the panel never crowds or is covered by the last tool.
    Private ReadOnly Property LogoPanelSpace As Integer
        Get
            Return If(_logo IsNot Nothing, LogoPanelHeight + LogicalToDeviceUnits(16), 0)
        End Get
    End Property

    ' The company logo panel: a rounded band pinned just above the toggle row, the logo
    ' centered inside it (proportionally fit). This is the full panel rect.
    Private ReadOnly Property LogoPanelRect As Rectangle
        Get
            Dim pad As Integer = LogicalToDeviceUnits(8)
            ' The panel's bottom sits 8 logical px above the toggle. At 100% DPI, Height 700,
            ' expanded, this is y 568 with height 80.
            Return New Rectangle(pad, ToggleRect.Y - LogicalToDeviceUnits(8) - LogoPanelHeight, Width - pad * 2, LogoPanelHeight)
        End Get
    End Property

    Private Function HitTest(pt As Point) As NavItem
        ' Bounds come from the last paint, and ResizeRedraw repaints after every resize so
        ' they follow the size. When bounds overlap, the first registered item wins.
        Return _items.FirstOrDefault(Function(i) i.Bounds.Contains(pt))
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        Dim item = HitTest(e.Location)
        ' The rail repaints only when the hovered item changes, so moving within one item
        ' causes no repaint.
        If item IsNot _hover Then
            _hover = item
            Invalidate()
        End If
        If item IsNot _tipItem Then
            _tipItem = item
            ' A label tooltip appears only when collapsed, since labels are hidden then.
            ' Passing "" clears it. Because this runs only when the item changes, toggling
            ' collapse under a resting pointer keeps the old tooltip until the pointer moves
            ' to another item.
            _tip.SetToolTip(Me, If(item IsNot Nothing AndAlso _collapsed, item.Text, ""))
        End If
        ' The hand cursor shows over an enabled item on an enabled rail, and always over the
        ' toggle.
        Cursor = If((item Is Nothing OrElse Not item.Enabled OrElse Not Enabled) AndAlso Not ToggleRect.Contains(e.Location), Cursors.Default, Cursors.Hand)
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = Nothing
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        ' The toggle is tested first and returns early, so MouseClick handlers never receive
        ' toggle clicks.
        If ToggleRect.Contains(e.Location) Then
            Collapsed = Not Collapsed
            Return
        End If
        Dim item = HitTest(e.Location)
        ' A click on a disabled item raises no ItemClicked, but the base MouseClick is still
        ' raised.
        If item IsNot Nothing AndAlso item.Enabled Then RaiseEvent ItemClicked(Me, item.Id)
        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = Theme.Current
        Dim g = e.Graphics
        g.Clear(p.NavBack)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        ' Layout runs on every paint, so bounds track width, height, DPI, collapse state and
        ' logo. Hit-testing depends on this.
        LayoutItems()

        ' ----- Tool-mark block: the tool mark in the rail's ink, with the title wordmark
        ' beside it when expanded. -----
        Dim markR As Integer = LogicalToDeviceUnits(14)
        Dim cx As Integer = LogicalToDeviceUnits(30)
        Dim cy As Integer = TopArea \ 2
        Theme.DrawToolMark(g, New PointF(cx, cy), markR, p.NavFore)
        If Not _collapsed Then
            ' A fixed 13-point font, created and disposed on each paint.
            Using ft As New Font("Segoe UI Semibold", 13)
                TextRenderer.DrawText(g, MarkTitle, ft,
                    New Rectangle(cx + markR + LogicalToDeviceUnits(10), 0, Width - cx - markR, TopArea),
                    p.NavFore, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            End Using
        End If

        ' ----- Section items: glyph always; label when expanded. -----
        For Each item As NavItem In _items
            ' An item is drawn dimmed when either the item or the whole rail is disabled.
            Dim en As Boolean = item.Enabled AndAlso Enabled
            ' A command is never "selected": it reads as a pressable action (hover only),
            ' not a persistent mode — that belongs to true navigation.
            Dim sel As Boolean = Not item.IsCommand AndAlso item.Id = _selectedId
            Dim r As Rectangle = item.Bounds
            ' Hover tints only enabled items, while a selected item keeps its tint even when
            ' disabled.
            If sel OrElse (item Is _hover AndAlso en) Then
                Using path = Theme.RoundedRect(New RectangleF(r.X, r.Y, r.Width, r.Height), LogicalToDeviceUnits(8))
                    ' Hover is NavFore at alpha 28, so the tint follows each theme's ink.
                    Using b As New SolidBrush(If(sel, p.NavSelected, Color.FromArgb(28, p.NavFore)))
                        g.FillPath(b, path)
                    End Using
                End Using
            End If
            If sel Then
                ' The slim, tall "active" bar at the item's left edge.
                Using bar As New SolidBrush(p.NavFore)
                    g.FillRectangle(bar, r.X, r.Y + LogicalToDeviceUnits(10), LogicalToDeviceUnits(3), r.Height - LogicalToDeviceUnits(20))
                End Using
            End If

            ' Disabled items use NavMuted at alpha 110, whether or not they are selected.
            Dim fore As Color = If(Not en, Color.FromArgb(110, p.NavMuted), If(sel, p.NavFore, p.NavMuted))
            ' symbol frame: the icon is centred in its own frame so every item's icon
            ' sits on the same column, independent of each label's width
            Dim iconRect As New Rectangle(r.X + LogicalToDeviceUnits(6), r.Y, LogicalToDeviceUnits(32), r.Height)
            ' render with the icon font
            If Theme.IconFont IsNot Nothing Then
                ' Without IconFont, glyphs and the toggle arrow are not drawn, but their hit
                ' areas still respond to clicks.
                TextRenderer.DrawText(g, item.Glyph, Theme.IconFont, iconRect, fore,
                    TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End If
            If Not _collapsed Then
                TextRenderer.DrawText(g, item.Text, Font,
                    New Rectangle(iconRect.Right + LogicalToDeviceUnits(8), r.Y, r.Right - iconRect.Right - 12, r.Height),
                    fore, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            End If
        Next

        ' ----- Company logo, above the bottom toggle row. -----
        If _logo IsNot Nothing Then DrawCompanyLogo(g)

        ' ----- Bottom toggle: the Segoe Fluent forward/back arrow from the icon font,
        ' flipping with the state, painted in the rail's muted ink. -----
        If Theme.IconFont IsNot Nothing Then
            TextRenderer.DrawText(g, If(_collapsed, Theme.IconForward, Theme.IconBack), Theme.IconFont, ToggleRect, p.NavMuted,
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End If
    End Sub

    ' Paints the logo panel — a rounded white band with the logo centered inside,
    ' proportionally fit. Collapsed it shows a thin, narrow slice (a badge) of the logo;
    ' expanded it shows the logo in full.
    Private Sub DrawCompanyLogo(g As Graphics)
        Dim panel As Rectangle = LogoPanelRect
        ' Guards against an empty or degenerate panel on a very narrow or very short rail.
        If panel.Width <= 0 OrElse panel.Height <= 0 Then Return
        ' Filled white, so the panel reads as a framed badge on the rail.
        Using path = Theme.RoundedRect(New RectangleF(panel.X, panel.Y, panel.Width, panel.Height), LogicalToDeviceUnits(8))
            Using b As New SolidBrush(Color.White)
                g.FillPath(b, path)
            End Using
        End Using

        ' The source slice: the whole logo expanded, a narrow band from its left edge
        ' (the mark) collapsed.
        Dim src As Rectangle = If(_collapsed,
            New Rectangle(0, 0, CInt(_logo.Width * 148 / 720), _logo.Height),   ' mark's bounds
            New Rectangle(0, 0, _logo.Width, _logo.Height))

        ' Fit the slice INSIDE the panel interior (inset for aesthetics) WITHOUT distortion,
        ' and CENTER it.
        Dim inner As Rectangle = Rectangle.Inflate(panel, -LogicalToDeviceUnits(If(_collapsed, 8, 12)), -LogicalToDeviceUnits(10))
        ' The inset can consume the whole panel at small sizes. In that case only the white
        ' band is drawn.
        If inner.Width <= 0 OrElse inner.Height <= 0 Then Return
        ' The smaller ratio keeps the whole slice inside the interior.
        Dim scale As Double = Math.Min(inner.Width / src.Width, inner.Height / src.Height)
        Dim dw = CInt(src.Width * scale), dh = CInt(src.Height * scale)
        Dim dest As New Rectangle(inner.X + (inner.Width - dw) \ 2, inner.Y + (inner.Height - dh) \ 2, dw, dh)
        ' The interpolation mode is restored so the Graphics state is left as it was found for
        ' the painting that follows.
        Dim prevInterp = g.InterpolationMode
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.DrawImage(_logo, dest, src, GraphicsUnit.Pixel)
        g.InterpolationMode = prevInterp
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Only the ToolTip is disposed here. The Logo image belongs to the host and is left
        ' alone.
        If disposing Then _tip.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Public NotInheritable Class NavItem
        Public Property Id As String
        Public Property Text As String
        Public Property Glyph As String
        Public Property AtBottom As Boolean
        Public Property Enabled As Boolean = True
        ' A one-shot action (camera / calibration): it never draws the "selected" highlight,
        ' so only true navigation (the page sections) carries a persistent tint.
        Public Property IsCommand As Boolean
        ''' <summary>
        ''' This is a Friend field written by LayoutItems during paint. Hosts can read an item's
        ''' properties but cannot set its bounds.
        ''' </summary>
        Friend Bounds As Rectangle
    End Class

End Class
