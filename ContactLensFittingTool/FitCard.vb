Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A framed surface that hosts a single task on the fitting flow screen.
''' Cards are direct children of the flow <see cref="TableLayoutPanel"/>
''' and auto-size vertically to their content.
''' </summary>
Public Class FitCard
    Inherits TableLayoutPanel

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw, True)

        ColumnCount = 1
        ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))

        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Dock = DockStyle.Fill
        BackColor = Theme.Surface
        Padding = New Padding(18, 12, 18, 12)
        Margin = New Padding(0, 0, 14, 14)
    End Sub

    Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
        MyBase.OnControlAdded(e)
        ' Keep every hosted section on its own auto-sized row; without this the
        ' TableLayoutPanel leaves the row count at zero and nothing is displayed.
        RowCount = Controls.Count
        While RowStyles.Count < RowCount
            RowStyles.Add(New RowStyle(SizeType.AutoSize))
        End While
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using pen As New Pen(Theme.Border)
            ' DrawRectangle outlines one pixel beyond its width and height, so subtracting 1
            ' keeps the right and bottom edges inside the control.
            e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
        End Using
    End Sub

End Class

''' <summary>
''' Paints the embedded product logo, fit to the control bounds and
''' respecting its padding and alignment. Falls back to nothing when the
''' logo resource is unavailable.
''' </summary>
Public Class LogoBox
    Inherits Control

    Private _alignment As HorizontalAlignment = HorizontalAlignment.Left

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint Or
                 ControlStyles.SupportsTransparentBackColor, True)
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
        BackColor = Color.Transparent
    End Sub

    ''' <summary>Where the logo sits when it is narrower than the box.</summary>
    <System.ComponentModel.DefaultValue(HorizontalAlignment.Left)>
    Public Property Alignment As HorizontalAlignment
        Get
            Return _alignment
        End Get
        Set(value As HorizontalAlignment)
            _alignment = value
            ' ResizeRedraw covers only size changes, so an alignment change needs its own
            ' repaint.
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The variant is chosen on every paint, so a theme switch shows after the next
        ' repaint.
        Dim logo As Image = If(Theme.Current.IsDark, Program.LogoImageForDark, Program.LogoImage)
        If logo Is Nothing Then Return

        Dim area As New Rectangle(Padding.Left, Padding.Top,
                                  ClientSize.Width - Padding.Horizontal,
                                  ClientSize.Height - Padding.Vertical)
        ' Padding wider or taller than the client leaves no room, so drawing stops rather than
        ' scaling to a zero or negative size.
        If area.Width <= 0 OrElse area.Height <= 0 Then Return

        ' The smaller scale factor keeps the whole logo inside the area with its aspect ratio
        ' intact; a 200x50 logo in a 100x40 area scales by min(0.5, 0.8) = 0.5 to 100x25.
        Dim ratio As Double = Math.Min(area.Width / CDbl(logo.Width), area.Height / CDbl(logo.Height))
        Dim drawWidth As Integer = CInt(logo.Width * ratio)
        Dim drawHeight As Integer = CInt(logo.Height * ratio)
        Dim x As Integer = area.X
        If _alignment = HorizontalAlignment.Center Then x = area.X + (area.Width - drawWidth) \ 2
        If _alignment = HorizontalAlignment.Right Then x = area.Right - drawWidth
        ' Integer division floors, so that 100x25 logo in a 40-high area sits at area.Y + 7,
        ' and any odd leftover pixel goes below or to the right.
        Dim y As Integer = area.Y + (area.Height - drawHeight) \ 2

        With e.Graphics
            .InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            .PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            .DrawImage(logo, New Rectangle(x, y, drawWidth, drawHeight))
        End With
    End Sub

End Class
