' Builds the common frame for the app's fixed-size dialogs: a header with a title and optional
' subtitle, a scrollable body, and a footer whose buttons are placed from right to left. The
' constructor sets up the three panels. Subclasses then call SetTitle and AddFooterButton, and
' fill Body, often using NewGrid and Stack to lay out labelled fields. When the handle is created,
' the title bar is themed. On load, the splash screen is closed and the controls are styled before
' the base Load event is raised, so Load handlers see controls that are already styled.
Imports System.Windows.Forms

''' <summary>
''' Shared shell for the application's dialogs: a header with a title block, a padded
''' body area, and a footer whose buttons are laid out from right to left.
''' </summary>
Public Class DialogBase
    Inherits Form

    Protected ReadOnly Header As New Panel()
    Protected ReadOnly Body As New Panel()
    Protected ReadOnly Footer As New FlowLayoutPanel()
    Protected ReadOnly TitleLabel As New Label()
    Protected ReadOnly SubtitleLabel As New Label()

    Public Sub New()
        SuspendLayout()
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = AutoScaleMode.Dpi
        Font = Theme.BodyFont
        BackColor = Theme.Surface
        ForeColor = Theme.Ink
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        KeyPreview = True
        Icon = Program.AppIcon

        ' Header
        Header.Dock = DockStyle.Top
        Header.Height = 76
        Header.Padding = New Padding(28, 20, 28, 0)
        Header.BackColor = Theme.Surface
        TitleLabel.AutoSize = True
        TitleLabel.Font = Theme.TitleFont
        TitleLabel.ForeColor = Theme.Ink
        TitleLabel.Location = New Point(26, 16)
        SubtitleLabel.AutoSize = True
        SubtitleLabel.Font = Theme.SmallFont
        SubtitleLabel.ForeColor = Theme.Muted
        SubtitleLabel.Location = New Point(28, 48)
        Header.Controls.Add(TitleLabel)
        Header.Controls.Add(SubtitleLabel)

        ' Footer
        Footer.Dock = DockStyle.Bottom
        Footer.Height = 68
        Footer.FlowDirection = FlowDirection.RightToLeft
        Footer.Padding = New Padding(28, 16, 20, 16)
        Footer.BackColor = Theme.SurfaceAlt
        ' Draws a one-pixel line in the border colour across the footer's top edge, separating it
        ' from the body, since the footer has no border of its own.
        AddHandler Footer.Paint,
            Sub(s, e)
                Using p As New Pen(Theme.Border)
                    e.Graphics.DrawLine(p, 0, 0, Footer.Width, 0)
                End Using
            End Sub

        ' Body
        Body.Dock = DockStyle.Fill
        Body.Padding = New Padding(28, 4, 28, 16)
        Body.AutoScroll = True
        Body.BackColor = Theme.Surface

        ' WinForms docks controls in reverse order of how they were added, so Header and Footer
        ' claim their edges first and the Fill-docked Body gets only the space between them;
        ' adding Body last would let it slide under them.
        Controls.Add(Body)
        Controls.Add(Footer)
        Controls.Add(Header)
        ResumeLayout(False)
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Theme.ApplyTitleBar(Me)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' Closes the splash screen before the dialog first appears, so the two windows are not
        ' shown together.
        SplashForm.CloseNow()
        Theme.StyleStandardControls(Me)
        MyBase.OnLoad(e)
    End Sub

    Protected Sub SetTitle(title As String, Optional subtitle As String = "")
        Text = title
        TitleLabel.Text = title
        SubtitleLabel.Text = subtitle
        SubtitleLabel.Visible = (subtitle <> "")
        ' With no subtitle, the header shrinks from 76 to 64 pixels, removing the empty subtitle
        ' row.
        If subtitle = "" Then Header.Height = 64
    End Sub

    ''' <summary>
    ''' Adds the logo to the header's right edge.
    ''' </summary>
    Protected Sub AddHeaderLogo()
        ' Docked to the right, this logo takes a 150-pixel strip of the header, and its bottom
        ' padding of 14 lifts it above the header's lower edge.
        Dim logo As New LogoBox() With {
            .Dock = System.Windows.Forms.DockStyle.Right,
            .Width = 150,
            .Alignment = System.Windows.Forms.HorizontalAlignment.Right,
            .Padding = New System.Windows.Forms.Padding(0, 0, 0, 14)
        }
        Header.Controls.Add(logo)
    End Sub

    Protected Function AddFooterButton(text As String, kind As ButtonKind, Optional icon As String = "") As ModernButton
        Dim b = ModernButton.Create(text, kind, icon)
        ' The footer flows right to left, so the first button added sits at the far right and each
        ' later one goes to its left, with an 8-pixel gap.
        b.Margin = New Padding(8, 0, 0, 0)
        Footer.Controls.Add(b)
        Return b
    End Function

    ''' <summary>Creates an N-column auto-sized grid docked to the top.</summary>
    Protected Shared Function NewGrid(columns As Integer) As TableLayoutPanel
        Dim grid As New TableLayoutPanel() With {
            .ColumnCount = columns, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top, .Margin = New Padding(0), .Padding = New Padding(0)
        }
        For i = 0 To columns - 1
            ' Each column gets an equal share of the width; for example, 3 columns give 33.33
            ' percent each.
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0! / columns))
        Next
        Return grid
    End Function

    ''' <summary>Wraps a small caption label and a field into a labelled cell.</summary>
    Protected Shared Function Stack(label As Control, field As Control) As Panel
        ' The right margin of 16 leaves a gap between this cell and the next cell in a grid row.
        Dim cell As New TableLayoutPanel() With {
            .ColumnCount = 1, .RowCount = 2, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 16, 0)
        }
        cell.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        ' Docking the field to the top stretches it across the cell's width, under its caption.
        field.Dock = DockStyle.Top
        cell.Controls.Add(label, 0, 0)
        cell.Controls.Add(field, 0, 1)
        Return cell
    End Function

End Class
