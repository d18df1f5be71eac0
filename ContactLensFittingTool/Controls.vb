' Defines themed WinForms building blocks that take their colours and fonts from Theme: a text
' input panel, a bordered card, a double-buffered panel, a segmented option picker and a status
' pill. TextField keeps the editing in an inner TextBox and draws only the border itself, changing
' it on focus and validity. SegmentedControl keeps its option texts, selected index and hover
' index in fields and recomputes segment rectangles from the texts for sizing, hit-testing and
' painting. The custom-painted controls clear to Theme.BackgroundBehind before drawing rounded
' shapes, so the area outside the rounded corners takes that colour.
Imports System.ComponentModel

''' <summary>Single-line text input drawn with the system TextBox inset inside a themed,
''' focus-aware rounded-less panel.  Exposes <see cref="Box"/> for behaviour.</summary>
Public Class TextField
    Inherits Panel

    ''' <summary>
    ''' Editing, selection and key handling all happen in this inner TextBox; the panel's Text
    ''' property reads and writes it directly.
    ''' </summary>
    Public ReadOnly Property Box As New TextBox()

    Public Sub New(Optional multiline As Boolean = False)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        BackColor = Theme.InputBack
        ' The docked TextBox fills the area inside this padding, which leaves room for a border of
        ' up to 2 pixels around it.
        Padding = New Padding(8, 7, 8, 5)
        Height = 34
        Margin = New Padding(0, 0, 0, 12)

        Box.BorderStyle = BorderStyle.None
        Box.Font = Theme.BodyFont
        Box.ForeColor = Theme.Ink
        Box.BackColor = Theme.InputBack
        Box.Dock = DockStyle.Fill
        Box.Multiline = multiline
        If multiline Then Box.ScrollBars = ScrollBars.Vertical
        Controls.Add(Box)

        ' The panel never has focus itself, so the inner box's focus changes must trigger a
        ' repaint for OnPaint to switch the border colour and width.
        AddHandler Box.GotFocus, Sub() Invalidate()
        AddHandler Box.LostFocus, Sub() Invalidate()
        AddHandler Box.Enter, Sub() Box.SelectAll()
    End Sub

    Public Overrides Property Text As String
        Get
            Return Box.Text
        End Get
        Set(value As String)
            Box.Text = value
        End Set
    End Property

    Private _invalid As Boolean
    Public Property Invalid As Boolean
        Get
            Return _invalid
        End Get
        Set(value As Boolean)
            ' Each assignment repaints the border, even when the value is unchanged.
            _invalid = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' A click on the padding around the box moves focus into the editable TextBox.
    ''' </summary>
    Protected Overrides Sub OnClick(e As EventArgs)
        Box.Focus()
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' An invalid state outranks focus, so a focused invalid field still shows the danger
        ' colour.
        Dim border = If(_invalid, Theme.Danger, If(Box.Focused, Theme.Primary, Theme.Border))
        Using pen As New Pen(border, If(Box.Focused OrElse _invalid, 2, 1))
            ' The 2-pixel pen is centred on the path, so the rectangle is shifted in by one pixel
            ' to keep the thicker stroke inside the control; the 1-pixel one runs from 0 to
            ' Width-1 so the last column and row are drawn.
            If Box.Focused OrElse _invalid Then
                e.Graphics.DrawRectangle(pen, 1, 1, Width - 2, Height - 2)
            Else
                e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
            End If
        End Using
    End Sub

End Class

''' <summary>White, bordered, padded card surface (theme aware at paint time).</summary>
Public Class Card
    Inherits Panel

    ''' <summary>Optional fixed palette; supply when the card must not follow the live theme.</summary>
    Public Property FixedPalette As Palette

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        BackColor = Theme.Surface
        Padding = New Padding(20)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The two-argument If uses FixedPalette when it is set and otherwise the live
        ' Theme.Current, checked again at every paint.
        Dim p = If(FixedPalette, Theme.Current)
        Using pen As New Pen(p.Border)
            e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
        End Using
    End Sub

End Class

''' <summary>Panel with double buffering enabled (used for smooth in-place previews).</summary>
Public Class BufferedPanel
    Inherits Panel

    Public Sub New()
        ' UserPaint is included here, unlike TextField and Card, so all painting runs through the
        ' control's own paint methods.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    End Sub
End Class

''' <summary>Pill-shaped segmented toggle: a row of mutually-exclusive options.</summary>
<DefaultEvent("SelectedIndexChanged")>
Public Class SegmentedControl
    Inherits Control

    Private ReadOnly _texts As New List(Of String)
    Private _selected As Integer = 0
    ''' <summary>
    ''' A value of -1 means the pointer is over no segment.
    ''' </summary>
    Private _hover As Integer = -1

    Public Event SelectedIndexChanged As EventHandler

    Public Sub New()
        ' StandardClick lets mouse clicks reach OnMouseClick; TabStop lets the control take focus
        ' for arrow-key selection.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.StandardClick, True)
        Font = Theme.StrongFont
        AutoSize = True
        Margin = New Padding(0, 0, 0, 12)
        Cursor = Cursors.Hand
        TabStop = True
    End Sub

    Public Sub SetOptions(ParamArray texts() As String)
        _texts.Clear() : _texts.AddRange(texts)
        ' SetOptions does not reset or clamp the selected index, so it can point past the new
        ' list.
        If AutoSize Then Size = GetPreferredSize(Size.Empty)
        Invalidate()
    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        ' Each segment is its text width plus 28 logical units, plus 2 pixels at each end; at 96
        ' DPI, texts 50 and 70 pixels wide give 78 + 98 + 4 = 200, with a floor of 40 and a fixed
        ' height of 34.
        Dim total As Integer = _texts.Sum(Function(t) TextRenderer.MeasureText(t, Me.Font).Width + LogicalToDeviceUnits(28)) + 4
        Return New Size(Math.Max(total, LogicalToDeviceUnits(40)), LogicalToDeviceUnits(34))
    End Function

    Public Property SelectedIndex As Integer
        Get
            Return _selected
        End Get
        Set(value As Integer)
            ' No range check happens here; the event fires only when the index really changes.
            If value <> _selected Then
                _selected = value
                Invalidate()
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' These widths must match GetPreferredSize, so the segments start at x = 2 and fill the
    ''' preferred width; they are rebuilt on every mouse move, click and paint.
    ''' </summary>
    Private Function SegmentRects() As List(Of Rectangle)
        Dim rects As New List(Of Rectangle)
        Dim x = 2
        For Each t In _texts
            Dim w = TextRenderer.MeasureText(t, Me.Font).Width + LogicalToDeviceUnits(28)
            rects.Add(New Rectangle(x, 2, w, Height - 4))
            x += w
        Next
        Return rects
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        ' FindIndex returns -1 outside all segments, which clears the hover highlight.
        Dim i = SegmentRects().FindIndex(Function(r) r.Contains(e.Location))
        If i <> _hover Then
            _hover = i : Invalidate()
        End If
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = -1 : Invalidate() : MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        Dim i = SegmentRects().FindIndex(Function(r) r.Contains(e.Location))
        ' Clicks outside every segment or while disabled leave the selection unchanged.
        If i >= 0 AndAlso Enabled Then SelectedIndex = i
        MyBase.OnMouseClick(e)
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' Left and Right are normally dialog navigation keys; claiming them as input keys delivers
        ' them to OnKeyDown.
        If keyData = Keys.Left OrElse keyData = Keys.Right Then Return True
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' The bounds checks stop at the first and last option instead of wrapping.
        If e.KeyCode = Keys.Left AndAlso _selected > 0 Then SelectedIndex -= 1
        If e.KeyCode = Keys.Right AndAlso _selected < _texts.Count - 1 Then SelectedIndex += 1
        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>
    ''' The track border colour depends on Focused, so focus changes need a repaint.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e) : Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ' Clearing first paints the pixels outside the rounded track with the colour from
        ' Theme.BackgroundBehind.
        g.Clear(Theme.BackgroundBehind(Me))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' The half-pixel offset centres the 1-pixel outline on pixel rows so antialiasing draws it
        ' crisply.
        Using track = Theme.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), LogicalToDeviceUnits(8))
            Using b As New SolidBrush(Theme.SurfaceAlt), pen As New Pen(If(Focused, Theme.Primary, Theme.Border))
                g.FillPath(b, track) : g.DrawPath(pen, track)
            End Using
        End Using

        Dim rects = SegmentRects()
        For i = 0 To rects.Count - 1
            Dim r = rects(i)
            Dim isSelected = (i = _selected)
            ' Only the selected and the hovered segment get a fill; selected takes priority, and
            ' it is greyed while disabled.
            If isSelected OrElse i = _hover Then
                Using path = Theme.RoundedRect(New RectangleF(r.X + 1, r.Y + 1, r.Width - 2, r.Height - 2), LogicalToDeviceUnits(6))
                    Using b As New SolidBrush(If(isSelected, If(Enabled, Theme.Primary, Theme.Disabled), Theme.Canvas))
                        g.FillPath(b, path)
                    End Using
                End Using
            End If
            TextRenderer.DrawText(g, _texts(i), Me.Font, r, If(isSelected, Theme.OnPrimary, If(Enabled, Theme.Ink, Theme.Disabled)), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        Next
    End Sub
End Class

''' <summary>Small rounded status pill drawn in one of four traffic-light states.</summary>
Public Class StatusChip
    Inherits Control

    Public Sub New()
        ' Transparent back colours are allowed, though OnPaint still clears the whole surface to
        ' the colour behind.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
        Font = Theme.StrongFont
        AutoSize = True
        Margin = New Padding(6, 3, 0, 0)
        AccessibleRole = AccessibleRole.PushButton
    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        ' The extra 38 logical units cover the dot area before the text, which starts at 27, plus
        ' the right-hand margin.
        Return New Size(TextRenderer.MeasureText(Text, Me.Font).Width + LogicalToDeviceUnits(38), LogicalToDeviceUnits(30))
    End Function

    Private _state As ChipState = ChipState.Neutral
    ''' <summary>Status state controlling fill and text colour.</summary>
    Public Property State As ChipState
        Get
            Return _state
        End Get
        Set(value As ChipState)
            _state = value
            Invalidate()
        End Set
    End Property

    Private _hover As Boolean
    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' The accessible name follows the label, and with AutoSize the chip resizes to fit the new
        ' text.
        AccessibleName = Text
        If AutoSize Then Size = GetPreferredSize(Size.Empty)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True : Invalidate() : MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hover = False : Invalidate() : MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim p = Theme.Current
        Dim g = e.Graphics
        g.Clear(Theme.BackgroundBehind(Me))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim ink As Color, fill As Color
        ' Any state other than Good, Warning or Bad falls through to the muted neutral colours.
        Select Case _state
            Case ChipState.Good : ink = p.Success : fill = p.SuccessSoft
            Case ChipState.Warning : ink = p.Warning : fill = p.WarningSoft
            Case ChipState.Bad : ink = p.Danger : fill = p.DangerSoft
            Case Else : ink = p.Muted : fill = p.SurfaceAlt
        End Select

        ' A radius of half the height makes both ends fully round; a 30-pixel-high chip gets 14.5.
        Using path = Theme.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), (Height - 1) / 2.0F)
            Using b As New SolidBrush(fill)
                g.FillPath(b, path)
                If _hover Then
                    Using pen As New Pen(ink, 1.5F)
                        g.DrawPath(pen, path)
                    End Using
                End If
            End Using
        End Using

        '' leading status dot
        Dim d = LogicalToDeviceUnits(9)
        Using b As New SolidBrush(ink)
            ' Integer division centres the dot vertically: Height 30 and d 9 give y = 21 \ 2 = 10.
            g.FillEllipse(b, LogicalToDeviceUnits(12), (Height - d) \ 2, d, d)
        End Using

        ' The text area runs from 27 to 4 units short of the right edge; EndEllipsis shortens text
        ' that does not fit when the chip is narrower than its preferred size.
        TextRenderer.DrawText(g, Text, Me.Font, New Rectangle(LogicalToDeviceUnits(27), 0, Width - LogicalToDeviceUnits(31), Height), p.Ink, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
    End Sub

End Class
