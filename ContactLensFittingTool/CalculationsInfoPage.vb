''' <summary>
''' Builds a read-only help page that explains, in translated text, the formulas behind the fitting
''' results, and tells its owner when the reader wants to go back. The constructor stacks one card
''' per topic into a top-docked, auto-sizing flow panel that sits inside a scrolling panel filling
''' the page's content area, so the whole page scrolls as one. Paragraph, Bullet and MakeCard share
''' TextWidth, which keeps the card width and the wrap width of each label in step. The page does no
''' navigation itself: Back only raises BackRequested, and the owner has to handle it.
''' </summary>
Public Class CalculationsInfoPage
    Inherits PageBase

    ' The width of the readable text column.
    Private Const TextWidth As Integer = 712

    ''' <summary>Raised when Back should be taken to the fitting.</summary>
    Public Event BackRequested As EventHandler

    ''' <summary>Assembles the page: the Back button, and one readable card per part of the fitting. The
    ''' first card carries the association's logo and a button that takes the reader to its website.</summary>
    Public Sub New()
        ' Title and subtitle go through Lang.Tr like the other texts here, so the page follows the
        ' chosen language.
        Title = Lang.Tr("About the calculations")
        Subtitle = Lang.Tr("How the Contact Lens Fitting Tool works out the starting lenses")

        Dim backButton = AddHeaderButton(Lang.Tr("Back to fitting"), ButtonKind.Primary, Theme.IconBack)
        ' Back only raises an event and does not switch pages itself, so nothing happens unless a
        ' handler is attached.
        AddHandler backButton.Click, Sub() RaiseEvent BackRequested(Me, EventArgs.Empty)

        ' The scroller takes the fill and the scrolling, and its larger bottom padding leaves
        ' space under the last card when scrolled to the end.
        Dim scroller As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True,
            .BackColor = Theme.Canvas, .Padding = New Padding(6, 6, 6, 24)}

        ' Because the body is docked to the top and sizes itself to its cards, it can grow taller
        ' than the scroller, and that extra height is what makes AutoScroll show a scroll bar.
        ' With WrapContents off, the cards stay in a single column.
        Dim body As New FlowLayoutPanel With {.Dock = DockStyle.Top, .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = Theme.Canvas}

        ' The logo, and a button below it; both open the website in the browser.
        Dim logo As New PictureBox With {.Image = Program.LoadImageResource("VELLANOLogo.jpg"),
            .SizeMode = PictureBoxSizeMode.Zoom, .Size = New Size(300, 45), .Cursor = Cursors.Hand,
            .BackColor = Color.White, .Margin = New Padding(0, 0, 0, 12)}
        ' The logo has a hand cursor because clicking it opens the same site as the button below
        ' it.
        AddHandler logo.Click, Sub() Program.OpenUrl("https://www.vellano.example/")

        Dim websiteButton = ModernButton.Create("www.vellano.example", ButtonKind.Secondary, Theme.IconOpen)
        websiteButton.Margin = New Padding(0, 4, 0, 6)
        AddHandler websiteButton.Click, Sub() Program.OpenUrl("https://www.vellano.example/")

        ' Cards appear from top to bottom in the order they are added here.
        body.Controls.Add(MakeCard(Lang.Tr("The Contact Lens Fitting Tool"),
            logo,
            Paragraph(Lang.Tr("The Contact Lens Fitting Tool was designed by the Association of Contact Lens Manufacturers to help contact lens practitioners determine the appropriate dimensions and power of contact lenses for their patients.")),
            Paragraph(Lang.Tr("The program only provides a starting point. Practitioners are expected to use their clinical judgement and take into account the specific fitting criteria recommended by the manufacturer before ordering lenses. Minerex Software Solutions and the Association of Contact Lens Manufacturers do not accept any liability in relation to the use of the program.")),
            websiteButton))

        ' These formulas are only text passed to Lang.Tr and are not computed from anything. For
        ' example, F = −5.00 D at d = 0.012 m gives −5.00 / (1 + 0.06) ≈ −4.72 D in the ocular
        ' plane.
        body.Controls.Add(MakeCard(Lang.Tr("Spectacle prescription"),
            Bullet(Lang.Tr("Mean sphere in the spectacle plane = sphere + cylinder / 2.")),
            Bullet(Lang.Tr("Mean sphere in the ocular plane = F / (1 − F × d), with d the vertex distance in metres.")),
            Bullet(Lang.Tr("Plus powers are shown in red and minus powers in blue."))))

        body.Controls.Add(MakeCard(Lang.Tr("Keratometry"),
            Bullet(Lang.Tr("Corneal power F = 337.5 / r, with r the corneal radius in mm.")),
            Bullet(Lang.Tr("Corneal astigmatism = the difference between F1 and F2."))))

        ' Example: flat K 7.80 mm with 2.00 D of corneal astigmatism is over 1.55 D, which gives
        ' BOZR 7.70 and total diameter 9.50. The power is −4.72 − 0.50 = −5.22, which rounds to
        ' −5.25 D.
        body.Controls.Add(MakeCard(Lang.Tr("Rigid gas permeable"),
            Bullet(Lang.Tr("BOZR: the flattest K. With corneal astigmatism over 1.55 D, 0.10 mm steeper; over 3.05 D, 0.20 mm steeper.")),
            Bullet(Lang.Tr("Total diameter: BOZR + 1.80 mm.")),
            Bullet(Lang.Tr("Power: the mean sphere in the ocular plane, with 0.50 D more minus for the 0.10 mm steeper fit and 1.00 D more for the 0.20 mm steeper fit, to the nearest 0.25 D.")),
            Bullet(Lang.Tr("Over 2 D of spectacle cylinder, a toric RGP is suggested."))))

        body.Controls.Add(MakeCard(Lang.Tr("Soft lenses"),
            Bullet(Lang.Tr("BOZR from the mean K: under 7.50 mm, 8.20; up to 8.10 mm, 8.50; up to 8.50 mm, 8.80; over 8.50 mm, 9.10.")),
            Bullet(Lang.Tr("Total diameter: (steep K + 0.75 × (flat K − steep K)) × 1.6 + 2, to the nearest 0.50 mm.")),
            Bullet(Lang.Tr("Spherical power: the mean sphere in the ocular plane, to the nearest 0.25 D.")),
            Bullet(Lang.Tr("Toric power: the sphere and the cylinder each taken to the ocular plane, to the nearest 0.25 D; the axis is that of the spectacles.")),
            Bullet(Lang.Tr("Lens orientation: if the trial toric lens settles rotated, the axis to order is compensated by the rotation of its marks. Rotation to the left (clockwise as you look at the eye) is added and rotation to the right is subtracted (LARS: left add, right subtract). For example, spectacles at 180 with the lens 10° to the left gives an axis of 10.")),
            Bullet(Lang.Tr("Over 1 D of spectacle cylinder, a soft toric lens is suggested."))))

        body.Controls.Add(MakeCard(Lang.Tr("Soft toric over-refraction"),
            Bullet(Lang.Tr("Enter the soft toric lens being worn (as labelled), how far it has rotated, and the spectacle over-refraction done over it.")),
            Bullet(Lang.Tr("The over-refraction is taken to the eye using its vertex distance, meridian by meridian.")),
            Bullet(Lang.Tr("On the eye, the lens cylinder sits at its labelled axis turned by the rotation: rotation to the left (clockwise as you look at the eye) lowers the axis, to the right raises it.")),
            Bullet(Lang.Tr("The lens on the eye and the over-refraction are combined as obliquely crossed cylinders (power vectors), giving the correction needed on the eye.")),
            Bullet(Lang.Tr("The new lens is expected to settle at the same angle, so its axis is compensated by the same rotation (LARS). Powers are rounded to 0.25 D and the axis to 1°."))))

        body.Controls.Add(MakeCard(Lang.Tr("Using the program"),
            Paragraph(Lang.Tr("Change a value with its arrows, the mouse wheel or the Up and Down keys (Page Up and Page Down for bigger steps), or click it and type a value, then press Enter. Tab moves to the next value, in the same order as the earlier program.")),
            Paragraph(Lang.Tr("Every result is worked out again as soon as a value changes. Copy results (Ctrl+C) copies the measurements and suggested lenses as text, to paste into the patient's record."))))

        scroller.Controls.Add(body)
        ' Only the scroller goes into Content, and the body must stay inside it for the page to
        ' scroll.
        Content.Controls.Add(scroller)
    End Sub

    ''' <summary>A paragraph of running text.</summary>
    Private Shared Function Paragraph(text As String) As Label
        Dim label = Theme.MakeLabel(text, False)
        ' The width is capped at TextWidth and the height is left free (0 means no limit), so long
        ' text grows downward instead of spreading past the card.
        label.MaximumSize = New Size(TextWidth, 0)
        label.Margin = New Padding(0, 0, 0, 10)
        Return label
    End Function

    ''' <summary>One calculation written out as a bullet.</summary>
    Private Shared Function Bullet(text As String) As Label
        ' The bullet is part of the text itself, so wrapped lines start at the left edge rather
        ' than under the first word.
        Dim label = Theme.MakeLabel("•  " & text, False)
        label.MaximumSize = New Size(TextWidth, 0)
        ' A 6-pixel gap, smaller than a paragraph's 10, keeps a card's bullets reading as one
        ' list.
        label.Margin = New Padding(0, 0, 0, 6)
        Return label
    End Function

    ''' <summary>Wraps a titled block of text in a card.</summary>
    Private Shared Function MakeCard(title As String, ParamArray items As Control()) As Control
        ' The card is built at TextWidth, the same width that Paragraph and Bullet cap their
        ' labels to.
        Dim card As New SettingsCard(TextWidth)
        Dim header = Theme.MakeSectionLabel(title)
        header.Margin = New Padding(0, 0, 0, 10)
        ' Headings take the brand accent colour so each card's title stands out from its text.
        header.ForeColor = Brand.Accent()
        card.Controls.Add(header)

        ' Items are added in the order they are passed, after the header.
        For Each control In items
            card.Controls.Add(control)
        Next

        Return card
    End Function
End Class
