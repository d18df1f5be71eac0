''' <summary>
''' The artwork of the splash window and the About dialog, drawn to fill any rectangle: the navy
''' brand block with the tool mark, the title and its caption, and below it, on white, the logo
''' and the version.
''' </summary>
Public NotInheritable Class SplashArt

    ''' <summary>The size the art is laid out at; it fits the About dialog's body.</summary>
    Public Shared ReadOnly LogicalSize As New Size(520, 300)

    Private Sub New()
    End Sub

    Public Shared Sub Draw(g As Graphics, bounds As Rectangle)
        ' Everything is laid out at LogicalSize and scaled to the rectangle, so 1040 wide draws
        ' twice as large.
        Dim s As Single = Math.Min(bounds.Width / CSng(LogicalSize.Width), bounds.Height / CSng(LogicalSize.Height))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.FillRectangle(Brushes.White, bounds)

        ' The brand block takes the upper 60 per cent.
        Dim block As New RectangleF(bounds.X, bounds.Y, bounds.Width, bounds.Height * 0.6F)
        Using navy As New SolidBrush(Brand.Navy)
            g.FillRectangle(navy, block)
        End Using
        Theme.DrawToolMark(g, New PointF(block.X + 64 * s, block.Y + block.Height / 2), 34 * s, Color.White)
        Dim textLeft = block.X + 118 * s
        Using titleFont As New Font(Theme.TitleFont.FontFamily, 17.0F * s, FontStyle.Bold, GraphicsUnit.Pixel),
              captionFont As New Font(Theme.BodyFont.FontFamily, 13.0F * s, GraphicsUnit.Pixel),
              title As New SolidBrush(Color.White), caption As New SolidBrush(Brand.NavySubtitle)
            g.DrawString(Program.ProductTitle, titleFont, title, textLeft, block.Y + block.Height / 2 - 24 * s)
            g.DrawString(Lang.Tr("CL Fitting Tool application"), captionFont, caption, textLeft, block.Y + block.Height / 2 + 4 * s)
        End Using

        ' Below the block, on white: the logo at the left and the version at the right.
        Dim below As New RectangleF(bounds.X + 24 * s, block.Bottom + 16 * s, bounds.Width - 48 * s, bounds.Bottom - block.Bottom - 32 * s)
        Dim logo = Program.LogoImage
        If logo IsNot Nothing AndAlso below.Height > 0 Then
            Dim height = below.Height
            g.DrawImage(logo, below.X, below.Y, height * logo.Width / logo.Height, height)
        End If
        Using versionFont As New Font(Theme.BodyFont.FontFamily, 12.0F * s, GraphicsUnit.Pixel),
              ink As New SolidBrush(Brand.Charcoal),
              format As New StringFormat With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Far}
            g.DrawString(Lang.Tr("Version {0}", UpdateService.CurrentVersionText), versionFont, ink, below, format)
        End Using
    End Sub

End Class
