' Provides a focusable numeric stepper that holds a Decimal, clamped or wrapped by Limit on every
' assignment. Arrow presses, the repeat timer, the wheel and the keys all funnel into StepBy.
' StepBy snaps to the increment grid and assigns Value, which raises ValueChanged only on a real
' change; SetQuietly skips the event. Typed characters build up in a buffer that Commit parses,
' rounds, clamps and assigns. Every stepping path calls Commit first, so a pending entry is
' applied before the step.
Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' A compact numeric stepper: click the upper ("up") or lower ("down") arrow
''' at the right edge to step, hold for accelerating auto-repeat, use the mouse
''' wheel or the arrow / PageUp / PageDown keys, or type a value directly
''' (digits, Enter to commit, Escape to revert).
''' </summary>
Public Class StepValue
    Inherits Control

    Private _value As Decimal
    ' Non-nothing while the user is mid-way through typing a value.
    Private _typing As String
    ' Where the mouse is: 1 = up arrow, 2 = down arrow, 3 = elsewhere over the control, 0 = outside.
    Private _hover As Integer
    ''' <summary>
    ''' 400 ms is the delay before auto-repeat begins. RepeatTick drops it to 60 ms, and each new
    ''' press resets it to 400.
    ''' </summary>
    Private ReadOnly _repeat As New Timer() With {.Interval = 400}
    ''' <summary>
    ''' This is +1 or −1 while a press is repeating and 0 otherwise.
    ''' </summary>
    Private _repeatDir As Integer
    ''' <summary>
    ''' Wheel delta not yet turned into steps. The remainder carries between events, so small-delta
    ''' wheels step once 120 has built up.
    ''' </summary>
    Private _wheel As Integer

    Public Property Minimum As Decimal
    Public Property Maximum As Decimal = 100D
    Public Property Increment As Decimal = 1D
    Public Property Wrap As Boolean
    ''' <summary>
    ''' When positive, typed entries round to this grid instead of to Increment.
    ''' </summary>
    Public Property TypedIncrement As Decimal

    ''' <summary>How the current value is rendered for display and for the
    ''' accessible description.</summary>
    Public Property Formatter As Func(Of Decimal, String) =
        Function(v) v.ToString("0.00", CultureInfo.InvariantCulture)

    Public Event ValueChanged As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.StandardClick Or
                 ControlStyles.Selectable Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.StandardDoubleClick, False)
        TabStop = True
        Font = New Font("Segoe UI Semibold", 11.0F)
        Size = New Size(96, 38)
        Cursor = Cursors.Hand
        AccessibleRole = AccessibleRole.SpinButton
        AddHandler _repeat.Tick, Sub() RepeatTick()
    End Sub

    Public Property Value As Decimal
        Get
            Return _value
        End Get
        Set(v As Decimal)
            ' Limit runs before the comparison, so a write that clamps to the current value raises
            ' nothing.
            v = Limit(v)
            If v <> _value Then
                _value = v
                AccessibleValue()
                Invalidate()
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    ''' <summary>Changes the value without raising ValueChanged — for programmatic
    ''' restoration, where per-change events would be unwanted.</summary>
    Public Sub SetQuietly(v As Decimal)
        ' Unlike the setter, this assigns even when unchanged and never raises ValueChanged.
        _value = Limit(v)
        AccessibleValue()
        Invalidate()
    End Sub

    Private Sub AccessibleValue()
        AccessibleDescription = Formatter(_value)
    End Sub

    Private Function Limit(v As Decimal) As Decimal
        ' With Wrap on, Minimum is ignored and values fold into (0, Maximum]. For Maximum 180: 190
        ' becomes 10, 0 becomes 180 and −5 becomes 175.
        If Wrap Then
            While v > Maximum : v -= Maximum : End While
            While v <= 0 : v += Maximum : End While
            Return v
        End If
        Return Math.Max(Minimum, Math.Min(Maximum, v))
    End Function

    ''' <summary>Steps the value by a number of clicks, snapped to the increment
    ''' grid when the value has been typed off-grid.</summary>
    Public Sub StepBy(steps As Integer)
        If steps = 0 Then Return
        Dim nv As Decimal
        ' A value is on the grid when value/Increment rounds to itself. For Increment 0.25, 1.10
        ' is off the grid. One step up goes to Ceiling(4.4)·0.25 = 1.25, two steps up go to 1.50,
        ' and one step down goes to Floor(4.4)·0.25 = 1.00.
        If Math.Round(_value / Increment, 0, MidpointRounding.AwayFromZero) * Increment = _value Then
            nv = _value + steps * Increment
        ElseIf steps > 0 Then
            nv = Math.Ceiling(_value / Increment) * Increment + (steps - 1) * Increment
        Else
            nv = Math.Floor(_value / Increment) * Increment + (steps + 1) * Increment
        End If
        Value = nv
    End Sub

    Private ReadOnly Property ArrowWidth As Integer
        Get
            Return LogicalToDeviceUnits(22)
        End Get
    End Property

    Private ReadOnly Property UpRect As Rectangle
        Get
            Dim w = ArrowWidth
            ' Both halves share a strip ArrowWidth wide inside a 1-pixel inset. The down half
            ' takes the remainder, so at Height 39 the up half is 18 rows and the down half 19.
            Return New Rectangle(Width - w - 1, 1, w, (Height - 2) \ 2)
        End Get
    End Property

    Private ReadOnly Property DownRect As Rectangle
        Get
            Dim w = ArrowWidth
            Return New Rectangle(Width - w - 1, 1 + (Height - 2) \ 2, w, Height - 2 - (Height - 2) \ 2)
        End Get
    End Property

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' The zones are 1 for up, 2 for down and 3 elsewhere. The control repaints only when the
        ' zone changes.
        Dim h = If(UpRect.Contains(e.Location), 1, If(DownRect.Contains(e.Location), 2, 3))
        If h <> _hover Then
            _hover = h
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hover = 0
        ' Leaving the control ends auto-repeat even while the button stays down.
        StopRepeat()
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Any button takes focus, but only the left button steps.
        Focus()
        If e.Button <> MouseButtons.Left Then Return
        Dim d = If(UpRect.Contains(e.Location), 1, If(DownRect.Contains(e.Location), -1, 0))
        If d <> 0 Then
            ' Any typed entry is applied first, so the step starts from the typed value.
            Commit()
            StepBy(d)
            _repeatDir = d
            _repeat.Interval = 400
            _repeat.Start()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        StopRepeat()
    End Sub

    Private Sub StopRepeat()
        _repeat.Stop()
        _repeatDir = 0
    End Sub

    Private Sub RepeatTick()
        _repeat.Interval = 60
        StepBy(_repeatDir)
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        Commit()
        _wheel += e.Delta
        ' Each 120 of delta is one step: a delta of 240 gives two steps up, while 60 gives none
        ' until another 60 arrives.
        While Math.Abs(_wheel) >= 120
            Dim s = If(_wheel > 0, 1, -1)
            _wheel -= s * 120
            StepBy(s)
        End While
        ' Marking the wheel event handled keeps it from being passed on to a parent control.
        If TypeOf e Is HandledMouseEventArgs Then
            DirectCast(e, HandledMouseEventArgs).Handled = True
        End If
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData
            ' Claiming these as input keys sends them to OnKeyDown instead of letting the form use
            ' them for navigation or its accept and cancel buttons.
            Case Keys.Up, Keys.Down, Keys.PageUp, Keys.PageDown, Keys.Enter, Keys.Escape
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.Up
                Commit() : StepBy(1) : e.Handled = True
            Case Keys.Down
                Commit() : StepBy(-1) : e.Handled = True
            Case Keys.PageUp
                ' PageUp and PageDown move four increments at once.
                Commit() : StepBy(4) : e.Handled = True
            Case Keys.PageDown
                Commit() : StepBy(-4) : e.Handled = True
            Case Keys.Enter
                Commit() : e.Handled = True
            Case Keys.Escape
                ' Escape drops the buffer and leaves Value unchanged. It is marked handled only
                ' when there was something to drop.
                If _typing IsNot Nothing Then
                    _typing = Nothing
                    Invalidate()
                    e.Handled = True
                End If
            Case Keys.Back
                ' Backspace trims one character and is marked handled even when no entry is in
                ' progress.
                If _typing IsNot Nothing AndAlso _typing.Length > 0 Then
                    _typing = _typing.Substring(0, _typing.Length - 1)
                    Invalidate()
                End If
                e.Handled = True
        End Select
    End Sub

    Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        Dim c = e.KeyChar
        ' A comma is stored as a point so the invariant parse accepts it. The buffer keeps at most
        ' 7 characters; further keys are swallowed.
        If Char.IsDigit(c) OrElse c = "."c OrElse c = ","c OrElse c = "-"c OrElse c = "+"c Then
            If _typing Is Nothing Then _typing = ""
            If _typing.Length < 7 Then _typing &= If(c = ","c, "."c, c)
            Invalidate()
            e.Handled = True
        ElseIf c = "p"c OrElse c = "P"c Then
            ' 'p' replaces any buffer with "0" and commits it, but only when the range allows
            ' negatives.
            If Minimum < 0 Then
                _typing = "0"
                Commit()
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub Commit()
        If _typing Is Nothing Then Return
        Dim t = _typing
        ' The buffer is cleared before parsing. Text that fails to parse, such as "-" or "1.2.",
        ' is simply dropped, and the current value shows again.
        _typing = Nothing
        Dim v As Decimal
        If Decimal.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then
            Dim inc = If(TypedIncrement > 0, TypedIncrement, Increment)
            ' For TypedIncrement 0.25, typing "1.3" gives 5.2, which rounds to 5 and becomes 1.25.
            ' The clamp comes before the setter's Limit, so with Wrap an out-of-range entry is
            ' clamped rather than wrapped.
            v = Math.Round(v / inc, 0, MidpointRounding.AwayFromZero) * inc
            v = Math.Max(Minimum, Math.Min(Maximum, v))
            Value = v
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        ' Leaving the control commits the buffer and ends any repeat, then repaints the focus
        ' colours.
        Commit()
        StopRepeat()
        Invalidate()
        MyBase.OnLostFocus(e)
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        Invalidate()
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        Dim p = Theme.Current
        g.Clear(Theme.BackgroundBehind(Me))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim outline = New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F)
        Dim radius = LogicalToDeviceUnits(6)
        Using path = Theme.RoundedRect(outline, radius)
            ' The fill uses the focus colour so an active field stands out.
            Using b = New SolidBrush(If(Focused, p.PrimarySoft, p.InputBack))
                g.FillPath(b, path)
            End Using
        End Using

        ' Per-side hover highlight, drawn beneath the arrows.
        Dim tint = If(p.IsDark, Color.FromArgb(30, 255, 255, 255), Color.FromArgb(16, 0, 0, 0))
        DrawArrow(g, UpRect, 1, "▲", tint)
        DrawArrow(g, DownRect, 2, "▼", tint)
        Using sep = New Pen(p.Border)
            ' A separator runs down the left edge of the arrow strip, inset 4 pixels top and
            ' bottom.
            g.DrawLine(sep, UpRect.X, 4, UpRect.X, Height - 5)
        End Using

        ' The value itself, or — mid typing — the buffer with a pseudo-caret.
        Dim area = New Rectangle(2, 0, UpRect.X - 2, Height)
        ' While typing, the buffer is shown with a trailing "|" as a caret in the primary colour
        ' instead of the formatted value.
        Dim shown = If(_typing IsNot Nothing, _typing & "|", Formatter(_value))
        TextRenderer.DrawText(g, shown, Font, area,
                              If(_typing IsNot Nothing, p.Primary, p.Ink),
                              TextFormatFlags.HorizontalCenter Or
                              TextFormatFlags.VerticalCenter Or
                              TextFormatFlags.NoPrefix)

        ' The border is drawn last over the fill and arrow highlights. Focus takes priority over
        ' hover, and the focused border is 2 logical pixels wide.
        Using path = Theme.RoundedRect(outline, radius)
            Using border = New Pen(If(Focused, p.Primary, If(_hover <> 0, p.Muted, p.Border)),
                                   If(Focused, LogicalToDeviceUnits(2), 1))
                g.DrawPath(border, path)
            End Using
        End Using
    End Sub

    Private Sub DrawArrow(g As Graphics, r As Rectangle, id As Integer, glyph As String, hoverBack As Color)
        Dim p = Theme.Current
        ' Only the hovered half gets the tinted background and the primary-coloured glyph.
        If _hover = id Then
            Using b = New SolidBrush(hoverBack)
                g.FillRectangle(b, r)
            End Using
        End If
        Using f = New Font("Segoe UI", 6.5F)
            TextRenderer.DrawText(g, glyph, f, r, If(_hover = id, p.Primary, p.Muted),
                                  TextFormatFlags.HorizontalCenter Or
                                  TextFormatFlags.VerticalCenter Or
                                  TextFormatFlags.NoPadding)
        End Using
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The repeat timer is disposed together with the control.
        If disposing Then _repeat.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
