Imports System.ComponentModel

Public Class ModernButton
    Inherits Button

    Public Sub New()
        ' Full user painting: the base Button draws nothing of its own, so every state must be
        ' handled in OnPaint.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        Cursor = Cursors.Hand
        Font = Theme.StrongFont
        Height = 36
        Margin = New Padding(0, 0, 8, 0)
        UseVisualStyleBackColor = False
    End Sub

    Private _kind As ButtonKind = ButtonKind.Secondary
    ''' <summary>Visual weight: Primary, Secondary (default), Ghost, Danger, OnDark.</summary>
    <DefaultValue(ButtonKind.Secondary)>
    Public Property Kind As ButtonKind
        Get
            Return _kind
        End Get
        Set(value As ButtonKind)
            _kind = value
            Invalidate()
        End Set
    End Property

    Private _icon As String = ""
    ''' <summary>Glyph from Theme.IconFont shown left of the text (PUA codepoint characters).</summary>
    <DefaultValue("")>
    Public Property IconGlyph As String
        Get
            Return _icon
        End Get
        Set(value As String)
            ' Nothing is stored as "", so HasIcon and the measuring calls always get a string.
            _icon = If(value, "")
            Invalidate()
        End Set
    End Property

    ''' <summary>When set, always paint with this exact Palette instead of the live
    ''' Theme.Current.  Use this so a button intended for a specific palette (e.g. a
    ''' "Light theme" toggle inside the dark top bar) keeps its design colours even
    ''' when the global theme is the opposite.</summary>
    <DefaultValue(GetType(Palette), Nothing)>
    Public Property FixedPalette As Palette

    Public Shared Function Create(text As String, kind As ButtonKind, Optional icon As String = "") As ModernButton
        ' AutoSize lets GetPreferredSize set the width from the text and icon.
        Return New ModernButton With {.Text = text, .Kind = kind, .IconGlyph = icon, .AutoSize = True}
    End Function

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        ' Chrome width = text + generous horizontal padding (+ icon if present)
        Dim textWidth As Integer = TextRenderer.MeasureText(Text, Me.Font).Width
        ' The proposed size is ignored. Example at 100% scaling: text 60 px gives 60 + 28 = 88 px
        ' wide and 36 px high; at 150% the padding becomes 42 px.
        Dim width As Integer = textWidth + LogicalToDeviceUnits(28)
        If HasIcon Then width += TextRenderer.MeasureText(_icon, Theme.IconFont).Width + LogicalToDeviceUnits(2)
        Return New Size(width, LogicalToDeviceUnits(36))
    End Function

    Private ReadOnly Property HasIcon As Boolean
        Get
            ' An icon counts only when a glyph is set and Theme.IconFont exists; otherwise no
            ' width is reserved and nothing is drawn.
            Return _icon <> "" AndAlso Theme.IconFont IsNot Nothing
        End Get
    End Property

    Private _hover, _pressed As Boolean

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hover = True : Invalidate()
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        ' Leaving also clears the pressed look, so dragging off while the button is held stops
        ' showing it as pressed.
        _hover = False : _pressed = False : Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        _pressed = True : Invalidate()
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        _pressed = False : Invalidate()
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        Invalidate()
        MyBase.OnEnabledChanged(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        '' If FixedPalette is set, always use it (ignoring the live Theme.Current)
        '' so this button's specific design palette is respected regardless of whether
        '' the app is in Light or Dark mode.  Text/BackColor also use this palette.
        Dim p = If(FixedPalette, Theme.Current)
        ' Clearing to the colour behind makes the corners outside the rounded path, and any
        ' transparent fill, blend with the parent.
        g.Clear(Theme.BackgroundBehind(Me))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim fill As Color, fore As Color, edge As Color = Color.Empty

        Select Case _kind
            Case ButtonKind.Primary
                fill = If(_pressed, p.PrimaryPressed, If(_hover, p.PrimaryHover, p.Primary))
                fore = p.OnPrimary
            Case ButtonKind.Danger
                '' White surface, red text, hairline red border (per design spec)
                fill = If(_hover OrElse _pressed, p.DangerSoft, p.Surface)
                fore = p.Danger
                edge = p.DangerEdge
            Case ButtonKind.Ghost
                fill = If(_pressed, p.Pressed, If(_hover, p.Canvas, Color.Transparent))
                fore = p.Ink
            Case ButtonKind.OnDark
                '' Overlaid onto a dark surface (e.g. the top bar) — subtle light tints
                fill = If(_pressed, Color.FromArgb(60, 255, 255, 255),
                         If(_hover, Color.FromArgb(35, 255, 255, 255), Color.Transparent))
                fore = Color.White
            Case Else ' Secondary
                fill = If(_pressed, p.Pressed, If(_hover, p.SurfaceAlt, p.Surface))
                fore = p.Ink
                edge = p.Border
        End Select

        If Not Enabled Then
            ' Disabled colours replace the kind colours after hover and press are worked out, so
            ' hover has no visible effect while disabled.
            fill = If(_kind = ButtonKind.Primary, p.PrimaryDisabled, If(_kind = ButtonKind.OnDark, Color.Transparent, p.SurfaceAlt))
            ' Primary and OnDark fall back to a fixed light grey instead of p.Disabled.
            fore = If(_kind = ButtonKind.Primary OrElse _kind = ButtonKind.OnDark, Color.FromArgb(225, 232, 240), p.Disabled)
        End If

        ' Inset by half a pixel so the anti-aliased hairline falls on pixel centres. For Width 100
        ' the path runs from 0.5 to 99.0.
        Using path = Theme.RoundedRect(New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F), LogicalToDeviceUnits(6))
            ' Transparent fills (Ghost and OnDark at rest) are skipped so the cleared background
            ' shows through.
            If fill.A > 0 Then
                Using b As New SolidBrush(fill)
                    g.FillPath(b, path)
                End Using
            End If
            ' The edge is drawn only while enabled, so disabled Secondary and Danger buttons have
            ' no border.
            If Not edge.IsEmpty AndAlso Enabled Then
                Using pen As New Pen(edge)
                    g.DrawPath(pen, path)
                End Using
            End If
            If Focused AndAlso ShowFocusCues Then
                ' The focus ring is white on OnDark because that kind sits on a dark surface.
                Using focus As New Pen(If(_kind = ButtonKind.OnDark, Color.White, p.Primary), 2)
                    g.DrawPath(focus, path)
                End Using
            End If
        End Using

        '' Text (+ optional leading icon)
        Dim textSize = TextRenderer.MeasureText(g, Me.Text, Me.Font)
        Dim iconWidth As Integer = 0
        If HasIcon Then iconWidth = TextRenderer.MeasureText(g, _icon, Theme.IconFont).Width
        Dim contentWidth = textSize.Width + iconWidth
        ' Icon and text are centred as one block. Example: Width 120 and content 70 gives x = 25.
        ' Content wider than the button makes x negative and clips both sides.
        Dim x = (Width - contentWidth) \ 2
        If HasIcon Then
            TextRenderer.DrawText(g, _icon, Theme.IconFont, New Rectangle(x, 0, iconWidth, Height), fore, TextFormatFlags.NoPadding Or TextFormatFlags.VerticalCenter)
            x += iconWidth
        End If
        TextRenderer.DrawText(g, Me.Text, Me.Font, New Rectangle(x, 0, textSize.Width + 2, Height), fore, TextFormatFlags.VerticalCenter)
    End Sub

End Class
