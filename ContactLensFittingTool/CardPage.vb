''' <summary>The shared look for the pages that break the program into cards. It holds the pieces
''' those pages have in common, so adding another card only takes laying the fields out.</summary>
Public MustInherit Class CardPage
    Inherits PageBase

    ''' <summary>The height of the value cell in a card's grids.</summary>
    Protected Const CellHeight As Integer = 38

    ''' <summary>A table with one row to lay a line of columns out in, each column kept to its share of
    ''' the width.</summary>
    Protected Function Row(columns As Integer, ParamArray percents As Single()) As TableLayoutPanel
        ' One ColumnStyle is added for each entry in percents, separately from columns, so the two
        ' have to agree.
        Dim table As New TableLayoutPanel With {
            .Dock = DockStyle.Top, .ColumnCount = columns, .RowCount = 1,
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .BackColor = Theme.Canvas, .Margin = New Padding(0)
        }
        For Each percent In percents
            table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, percent))
        Next
        table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Return table
    End Function

    ''' <summary>Makes a card to hold a block of related controls. If headerButton is not nothing
    ''' it sits in the card's title row, on the right of the heading.</summary>
    Protected Function MakeCard(title As String, headerButton As Control, ParamArray items As Control()) As FitCard
        Dim card As New FitCard()
        Dim header As New TableLayoutPanel With {
            .ColumnCount = 2, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill, .BackColor = Theme.Surface, .Margin = New Padding(0, 0, 0, 8)
        }
        ' Column 0 takes all the spare width and column 1 sizes to its button, which pushes the
        ' button to the right edge.
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        Dim heading = Theme.MakeSectionLabel(title)
        heading.ForeColor = Brand.Accent()
        heading.Anchor = AnchorStyles.Left
        heading.Margin = New Padding(0, 6, 0, 0)
        header.Controls.Add(heading, 0, 0)
        ' Without a button, the auto-sized second column stays empty and takes no width.
        If headerButton IsNot Nothing Then
            headerButton.Margin = New Padding(0)
            header.Controls.Add(headerButton, 1, 0)
        End If
        card.Controls.Add(header)
        For Each control In items
            card.Controls.Add(control)
        Next
        Return card
    End Function

    ''' <summary>Lays the right eye and the left eye out in two rows against the captions: a column of
    ''' their letters beside the cells.</summary>
    Protected Function EyeGrid(captions As String(), cells As Func(Of Integer, Control()),
                               Optional separatorAfter As Integer = -1) As TableLayoutPanel
        Dim columns = captions.Length
        Dim grid As New TableLayoutPanel With {
            .ColumnCount = columns + 1, .RowCount = 3,
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill, .BackColor = Theme.Surface, .Margin = New Padding(0, 0, 0, 4)
        }
        ' A fixed 30 px column holds the R/L letters. The rest share the width equally; for
        ' example, 4 captions get 25% each.
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 30))
        For i = 0 To columns - 1
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / columns))
        Next
        For i = 0 To 2
            grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        For c = 0 To columns - 1
            Dim caption As New Label With {
                .Text = captions(c), .AutoSize = False, .Dock = DockStyle.Fill,
                .Height = 22, .TextAlign = ContentAlignment.BottomCenter, .Font = Theme.SmallFont,
                .ForeColor = Theme.Muted, .Margin = New Padding(3, 0, 3, 2)
            }
            grid.Controls.Add(caption, c + 1, 0)
        Next
        ' Row 0 holds the captions. Run 0 is the right eye in row 1 and run 1 is the left eye in
        ' row 2, and cells is called with the same index, so it has to return that eye's controls.
        For run = 0 To 1
            Dim letter As New Label With {
                .Text = If(run = 0, Lang.Tr("R"), Lang.Tr("L")), .AutoSize = False, .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft, .Font = Theme.SectionFont, .ForeColor = Theme.Ink,
                .Margin = New Padding(0, 3, 0, 3)
            }
            Tip.SetToolTip(letter, If(run = 0, Lang.Tr("Right eye"), Lang.Tr("Left eye")))
            grid.Controls.Add(letter, 0, run + 1)
            Dim cellControls = cells(run)
            For i = 0 To cellControls.Length - 1
                ' With the default separatorAfter of −1, no index matches, so every cell keeps
                ' equal margins.
                cellControls(i).Dock = DockStyle.Fill
                cellControls(i).Height = CellHeight
                ' A wider right hand margin sets the groups that move together apart.
                cellControls(i).Margin = New Padding(3, 3, If(i = separatorAfter, 14, 3), 3)
                grid.Controls.Add(cellControls(i), i + 1, run + 1)
            Next
        Next
        Return grid
    End Function

    ''' <summary>Makes the Reset button that sits by each card's heading.</summary>
    Protected Function ResetButton(action As System.Action, tipText As String) As ModernButton
        Dim btn = ModernButton.Create(Lang.Tr("Reset"), ButtonKind.Ghost, Theme.IconRefresh)
        Tip.SetToolTip(btn, tipText)
        AddHandler btn.Click, Sub() action()
        Return btn
    End Function

    ''' <summary>Styles the card's warning note - a line that can wrap and that warns when a reading is
    ''' off, hidden until it is needed.</summary>
    Protected Function NoteLabel(l As Label) As Label
        ' A zero height in MaximumSize lets the note wrap at 300 px and grow downwards.
        l.AutoSize = True
        l.Font = Theme.StrongFont
        l.ForeColor = Theme.Warning
        l.Margin = New Padding(0, 4, 0, 4)
        l.MaximumSize = New Size(300, 0)
        ' The note starts hidden; the page shows it only when a reading needs a warning.
        l.Visible = False
        Return l
    End Function
End Class
