'---------------------------------------------------------------------------------------
' Class     : SettingsPage
' Purpose   : The Settings screen: a grouped side navigation on the left, the chosen
'             page on the right, and Save / Cancel at the bottom. The page area
'             scrolls. App-wide preferences come first, then Help and Admin.
'---------------------------------------------------------------------------------------
Public Class SettingsPage
    Inherits PageBase

    ''' <summary>
    ''' Raised with saved = True only after the settings file has been written, and with False when
    ''' Cancel is clicked and CanLeave agrees; the listener decides what happens to the screen.
    ''' </summary>
    Public Event Finished(sender As Object, saved As Boolean)

    ' --- A page section: each lives on its own panel inside the host ---
    Private NotInheritable Class PageInfo
        ''' <summary>
        ''' Key is matched against the constructor's startPage and against SelectPage; Panel is the
        ''' page shown in the host and Item is its navigation entry, so ShowPage can switch both
        ''' together.
        ''' </summary>
        Public Key As String = ""
        Public Panel As Control
        Public Item As SettingsNavItem
    End Class

    ''' <summary>
    ''' Used for the update check and the calculations info, and as the dialog owner while the page
    ''' is not yet on a form.
    ''' </summary>
    Private ReadOnly _main As MainForm
    ''' <summary>
    ''' Pages in the order AddPage was called, which is also the navigation order; index 0 is the
    ''' fallback start page and the list order drives Ctrl+Tab cycling.
    ''' </summary>
    Private ReadOnly _pages As New List(Of PageInfo)
    Private ReadOnly _nav As New FlowLayoutPanel
    Private ReadOnly _host As New Panel
    ''' <summary>
    ''' The page now visible; Nothing only until the constructor's final ShowPage call.
    ''' </summary>
    Private _page As PageInfo
    ''' <summary>
    ''' Set after a successful save so CanLeave lets the page go without comparing or asking again.
    ''' </summary>
    Private _saved As Boolean

    ''' <summary>
    ''' As New on a multi-name declaration gives each name its own CheckBox; both are filled from
    ''' the stored settings in BuildGeneral and compared against them in IsDirty.
    ''' </summary>
    Private ReadOnly chkRemember, chkUpdates As New CheckBox

    ''' <summary>
    ''' Tiles in the order Light, Dark, Blue as built in BuildAppearance; the arrow-key handling
    ''' steps through this list by index.
    ''' </summary>
    Private ReadOnly _tiles As New List(Of SchemeTile)
    Private ReadOnly cboLanguage As New ComboBox

    ''' <summary>
    ''' The pending scheme choice, seeded from the stored settings; SaveAndClose does not write it
    ''' into the settings object, and CanLeave resets it to the stored value when leaving without
    ''' saving.
    ''' </summary>
    Public Property SelectedScheme As ColourScheme
    Public Property SelectedLanguage As AppLanguage

    ''' <summary>
    ''' One width shared by cards, rows, hints and checkboxes so text wraps at the same column on
    ''' every page.
    ''' </summary>
    Private Const TextWidth As Integer = 612

    ''' <summary>
    ''' With the default empty startPage no key matches and the first page, General, is shown.
    ''' </summary>
    Public Sub New(main As MainForm, Optional startPage As String = "")
        _main = main
        SelectedScheme = Program.Settings.ColourScheme
        SelectedLanguage = Program.Settings.Language
        Me.SuspendLayout()
        Title = Lang.Tr("Settings")
        Subtitle = Lang.Tr("Changes take effect when you click Save.")

        ' --- Navigation column on the left: the grouped list of pages ---
        Dim nav As New Panel With {.Dock = DockStyle.Left, .Width = 244,
                                   .BackColor = Theme.Surface,
                                   .Padding = New Padding(12, 14, 12, 12)}
        ' Draws a one-pixel divider on the right edge of the navigation column, one pixel in so it
        ' stays inside the client area.
        AddHandler nav.Paint, Sub(s, e)
                                  Using pen As New Pen(Theme.Border)
                                      e.Graphics.DrawLine(pen, nav.Width - 1, 0, nav.Width - 1, nav.Height)
                                  End Using
                              End Sub
        ' A top-down, non-wrapping flow keeps the navigation as a single vertical list that
        ' scrolls rather than spilling into a second column.
        _nav.Dock = DockStyle.Fill
        _nav.FlowDirection = FlowDirection.TopDown
        _nav.WrapContents = False
        _nav.AutoScroll = True
        _nav.BackColor = Theme.Surface
        nav.Controls.Add(_nav)

        ' --- Save / Cancel bar pinned at the bottom of the screen ---
        Dim buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 66,
                                       .BackColor = Theme.SurfaceAlt}
        ' Draws a one-pixel divider along the top edge of the button bar.
        AddHandler buttons.Paint, Sub(s, e)
                                      Using pen As New Pen(Theme.Border)
                                          e.Graphics.DrawLine(pen, 0, 0, buttons.Width, 0)
                                      End Using
                                  End Sub
        ' RightToLeft flow puts the first-added control at the right edge, so Save sits rightmost
        ' with Cancel to its left; AutoSize with Dock Right keeps the row only as wide as the
        ' buttons.
        Dim buttonRow As New FlowLayoutPanel With {.Dock = DockStyle.Right,
                                                   .FlowDirection = FlowDirection.RightToLeft,
                                                   .WrapContents = False,
                                                   .AutoSize = True,
                                                   .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                                   .Padding = New Padding(0, 15, 20, 0),
                                                   .BackColor = Theme.SurfaceAlt}
        Dim save As ModernButton = ModernButton.Create(Lang.Tr("Save"), ButtonKind.Primary, Theme.IconAccept)
        Dim cancel As ModernButton = ModernButton.Create(Lang.Tr("Cancel"), ButtonKind.Secondary, "")
        save.Margin = New Padding(8, 0, 0, 0)
        cancel.Margin = New Padding(8, 0, 0, 0)
        AddHandler save.Click, Sub() SaveAndClose()
        ' Nothing happens if the user declines to discard changes; otherwise the listener learns
        ' the page closed without saving.
        AddHandler cancel.Click, Sub()
                                     If CanLeave() Then RaiseEvent Finished(Me, False)
                                 End Sub
        buttonRow.Controls.Add(save)
        buttonRow.Controls.Add(cancel)
        buttons.Controls.Add(buttonRow)

        ' --- The scrolling host holds the page panels ---
        _host.Dock = DockStyle.Fill
        ' Each page panel is docked to the top and auto-sized, so the host scrolls when a page is
        ' taller than the window.
        _host.AutoScroll = True
        _host.BackColor = Theme.Canvas
        _host.Padding = New Padding(30, 18, 30, 24)

        ' --- Program preferences first; Help and Admin after them ---
        AddGroup(Lang.Tr("Program"))
        AddPage("general", Lang.Tr("General"), Theme.IconSettings, BuildGeneral())
        AddPage("appearance", Lang.Tr("Appearance and language"), Theme.IconColour, BuildAppearance())
        AddGroup(Lang.Tr("Help"))
        AddPage("about", Lang.Tr("About"), Theme.IconInfo, BuildAbout())
        AddPage("admin", Lang.Tr("Admin"), Theme.IconLock, BuildAdmin())

        ' --- The border panel gives the page a thin frame like the other screens ---
        Dim frame As New Panel With {.Dock = DockStyle.Fill,
                                     .BackColor = Theme.Border,
                                     .Padding = New Padding(1)}
        ' Docked controls are laid out from the last added backwards, so the bottom bar takes the
        ' full width first, the navigation then takes the left of what remains, and the host fills
        ' the rest.
        frame.Controls.Add(_host)
        frame.Controls.Add(nav)
        frame.Controls.Add(buttons)
        Content.Controls.Add(frame)
        Me.ResumeLayout(False)

        ' FirstOrDefault yields Nothing for an unknown key, in which case the first page is shown.
        Dim start As PageInfo = _pages.FirstOrDefault(Function(x) x.Key = startPage)
        ShowPage(If(start, _pages(0)))
    End Sub

    ''' <summary>
    ''' Styles the child controls before the base class raises Load, so handlers of Load see them
    ''' already themed.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        Theme.StyleStandardControls(Me)
        MyBase.OnLoad(e)
    End Sub

    Private ReadOnly Property Owner As Form
        Get
            ' FindForm is Nothing while the page is not parented to a form, so dialogs fall back
            ' to the main form as owner.
            Return If(FindForm(), _main)
        End Get
    End Property

    '---------------------------------------------------------------------------------------
    ' AddGroup : Adds a small uppercase label in the navigation list to band a set of
    '            pages together. The first group has a smaller gap above it.
    '---------------------------------------------------------------------------------------
    Private Sub AddGroup(caption As String)
        ' Only the very first control in the list gets the 4-pixel top gap; every later group
        ' label is set 16 pixels below the item above it.
        Dim gap As Integer = If(_nav.Controls.Count = 0, 4, 16)
        ' Upper-cases with the current culture so the band label follows the user's language
        ' rules.
        Dim groupLabel As New Label With {.Text = caption.ToUpper(Globalization.CultureInfo.CurrentCulture),
                                          .AutoSize = True,
                                          .Font = New Font("Segoe UI Semibold", 8.0!),
                                          .ForeColor = Theme.Muted,
                                          .Margin = New Padding(10, gap, 0, 6)}
        _nav.Controls.Add(groupLabel)
    End Sub

    '---------------------------------------------------------------------------------------
    ' AddPage : Adds one page section: its own panel stacking a title and its content,
    '           and a navigation item that shows that panel.
    '---------------------------------------------------------------------------------------
    Private Sub AddPage(key As String, pageTitle As String, glyph As String,
                        pageContent As Control)
        ' Starts hidden; ShowPage makes exactly one page panel visible at a time.
        Dim pagePanel As New FlowLayoutPanel With {.Dock = DockStyle.Top,
                                                   .FlowDirection = FlowDirection.TopDown,
                                                   .WrapContents = False,
                                                   .AutoSize = True,
                                                   .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                                   .BackColor = Theme.Canvas,
                                                   .Visible = False}
        pagePanel.Controls.Add(New Label With {.Text = pageTitle, .AutoSize = True,
                                               .Font = Theme.TitleFont, .ForeColor = Theme.Ink,
                                               .Margin = New Padding(0, 0, 0, 14)})
        pagePanel.Controls.Add(pageContent)
        _host.Controls.Add(pagePanel)

        ' The lambda below captures this info object, so each navigation item always shows its own
        ' page.
        Dim info As New PageInfo With {.Key = key, .Panel = pagePanel}
        Dim item As New SettingsNavItem(pageTitle, glyph) With {.Width = 218, .Height = 38,
                                                                .Margin = New Padding(0, 0, 0, 2)}
        AddHandler item.Click, Sub() ShowPage(info)
        info.Item = item
        _nav.Controls.Add(item)
        _pages.Add(info)
    End Sub

    Private Sub ShowPage(p As PageInfo)
        ' Re-clicking the current item returns here, leaving the scroll position where the user
        ' left it.
        If p Is _page Then Return
        _page = p
        _host.SuspendLayout()
        ' Visibility and the navigation highlight are updated in the same pass so they never
        ' disagree.
        For Each info In _pages
            info.Panel.Visible = (info Is p)
            info.Item.Selected = (info Is p)
        Next
        ' A newly shown page always starts scrolled to the top.
        _host.AutoScrollPosition = Point.Empty
        _host.ResumeLayout(True)
    End Sub

    Public Sub SelectPage(key As String)
        Dim p As PageInfo = _pages.FirstOrDefault(Function(x) x.Key = key)
        If p IsNot Nothing Then ShowPage(p)
    End Sub

    '---------------------------------------------------------------------------------------
    ' ProcessCmdKey : Ctrl+Tab / Ctrl+Shift+Tab move through the pages.
    '---------------------------------------------------------------------------------------
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Cycles with wrap-around: with four pages and General at index 0, Ctrl+Shift+Tab gives i
        ' = -1 and (-1 + 4) Mod 4 = 3, which is Admin; Ctrl+Tab from index 3 gives 4 Mod 4 = 0.
        ' Adding Count before Mod keeps the index non-negative.
        If keyData = (Keys.Control Or Keys.Tab) OrElse
           keyData = (Keys.Control Or Keys.Shift Or Keys.Tab) Then
            Dim i As Integer = _pages.IndexOf(_page) + If((keyData And Keys.Shift) = Keys.Shift, -1, 1)
            ShowPage(_pages((i + _pages.Count) Mod _pages.Count))
            Return True
        End If

        ' --- Arrow keys move the selection among the scheme tiles like radio buttons ---
        If _tiles.Any(Function(t) t.Focused) Then
            If keyData = Keys.Left OrElse keyData = Keys.Right Then
                ' FindIndex returns -1 if no tile matches. Moves are clamped, not wrapped: from
                ' Dark (1), Left gives 0; from Light (0), Left gives -1, clamped to 0; from Blue
                ' (2), Right gives 3, clamped to 2.
                Dim i As Integer = _tiles.FindIndex(Function(t) t.Scheme = SelectedScheme)
                i = Math.Max(0, Math.Min(_tiles.Count - 1, i + If(keyData = Keys.Left, -1, 1)))
                SelectScheme(_tiles(i).Scheme)
                ' Focus follows the selection so the next arrow key still lands here.
                _tiles(i).Focus()
                Return True
            End If
        End If
        ' All other keys, including arrows outside the tiles, go to the normal handling.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    '---------------------------------------------------------------------------------------
    ' Pages
    '---------------------------------------------------------------------------------------

    Private Function BuildGeneral() As Control
        ' The checkbox starts from the stored value; changes stay only in the control until Save.
        SetupCheck(chkRemember, Lang.Tr("Open with the values entered last time"),
                   Program.Settings.RememberValues)
        Dim fit As Control = MakeCard(Lang.Tr("Fitting"),
                                      chkRemember,
                                      Hint(Lang.Tr("Otherwise the program starts with plano, no cylinder and 7.50 mm in both eyes, ready for a new patient.")))

        SetupCheck(chkUpdates, Lang.Tr("Check for updates when the program starts"),
                   Program.Settings.UpdateCheckAtStart)
        Dim checkNow As ModernButton = ActionButton(Lang.Tr("Check for updates now"), Theme.IconRefresh,
                                                    Sub()
                                                        ' When the check returns, the checkbox is set back
                                                        ' to the stored value, which also overwrites any
                                                        ' unsaved change the user made to it; the IsDisposed
                                                        ' test skips this if the page was closed meanwhile.
                                                        _main.CheckForUpdates(Nothing, Owner)
                                                        ' --- Reflect a newly disabled automatic check ---
                                                        If Not IsDisposed Then chkUpdates.Checked = Program.Settings.UpdateCheckAtStart
                                                    End Sub)
        Dim updates As Control = MakeCard(Lang.Tr("Updates"),
                                          chkUpdates,
                                          Hint(Lang.Tr("This computer has version {0}.", UpdateService.CurrentVersionText)),
                                          Row(checkNow))
        Return Stack(fit, updates)
    End Function

    Private Function BuildAppearance() As Control
        Dim tileRow As New FlowLayoutPanel With {.AutoSize = True,
                                                 .WrapContents = False,
                                                 .Margin = New Padding(0, 4, 0, 8),
                                                 .BackColor = Theme.Surface}
        ' The fixed order of this array is the tile order used for keyboard movement.
        For Each s In {ColourScheme.Light, ColourScheme.Dark, ColourScheme.Blue}
            Dim tile As New SchemeTile(s, SchemeTile.SchemeName(s)) With {.Selected = (s = SelectedScheme),
                                                                          .Margin = New Padding(0, 0, 14, 0)}
            ' The scheme is read from the clicked tile itself rather than the loop variable.
            AddHandler tile.Click, Sub(sender, e) SelectScheme(CType(sender, SchemeTile).Scheme)
            _tiles.Add(tile)
            tileRow.Controls.Add(tile)
        Next
        Dim schemes As Control = MakeCard(Lang.Tr("Colour scheme"),
                                          tileRow,
                                          Hint(Lang.Tr("The colour scheme and language can also be chosen at the top right of the main window.")))

        cboLanguage.DropDownStyle = ComboBoxStyle.DropDownList
        cboLanguage.Font = Theme.BodyFont
        cboLanguage.Width = 260
        cboLanguage.Margin = New Padding(0, 2, 0, 10)
        ' Items are added in Lang.Languages order, so a combo index is also an index into that
        ' array.
        For Each language As AppLanguage In Lang.Languages
            cboLanguage.Items.Add(Lang.LanguageName(language))
        Next
        ' Array.IndexOf returns -1 for a language not in the list, which leaves the combo with no
        ' selection; IsDirty and SaveAndClose then treat it as index 0.
        cboLanguage.SelectedIndex = Array.IndexOf(Lang.Languages, SelectedLanguage)
        Dim languageCard As Control = MakeCard(Lang.Tr("Language"),
                                               cboLanguage,
                                               Hint(Lang.Tr("Prescriptions are always written with a decimal point, as in every language.")))
        Dim applyNote As Label = Hint(Lang.Tr("The program's windows change to the new colours and language when you click Save."))
        Return Stack(schemes, languageCard, applyNote)
    End Function

    ''' <summary>
    ''' Updates the pending choice and moves the highlight to exactly the tile with that scheme.
    ''' </summary>
    Private Sub SelectScheme(s As ColourScheme)
        SelectedScheme = s
        For Each tile In _tiles
            tile.Selected = (tile.Scheme = s)
        Next
    End Sub

    Private Function BuildAbout() As Control
        Dim titleLabel As Label = Theme.MakeLabel(Program.ProductTitle, False)
        titleLabel.Font = Theme.SectionFont
        Dim about As ModernButton = ActionButton(Lang.Tr("About {0}", Program.ProductTitle), Theme.IconInfo,
                                                 Sub()
                                                     Using f As New AboutForm
                                                         ' Modal over the owner form; Using disposes the
                                                         ' dialog when it closes.
                                                         f.ShowDialog(Owner)
                                                     End Using
                                                 End Sub)
        Dim calculationsButton As ModernButton = ActionButton(Lang.Tr("About the calculations"), Theme.IconHelp,
                                                              Sub() _main.ShowCalculationsInfo())
        Dim eula As ModernButton = ActionButton(Lang.Tr("Licence agreement"), Theme.IconNotes,
                                                Sub()
                                                    Using f As New EulaForm
                                                        f.ShowDialog(Owner)
                                                    End Using
                                                End Sub)
        Dim card As Control = MakeCard("",
                                       titleLabel,
                                       Hint(Lang.Tr("Version {0}", UpdateService.CurrentVersionText)),
                                       Row(about, calculationsButton, eula))

        Dim website As ModernButton = ActionButton("www.minerex.example", Theme.IconOpen,
                                                   Sub() Program.OpenUrl("https://www.minerex.example"))
        Dim logs As ModernButton = ActionButton(Lang.Tr("Open log folder"), Theme.IconFolder,
                                                Sub()
                                                    ' Creating the folder first means the open call
                                                    ' always has a folder to show; it does nothing if
                                                    ' the folder already exists.
                                                    IO.Directory.CreateDirectory(Log.Folder)
                                                    Program.OpenUrl(Log.Folder)
                                                End Sub)
        Dim support As Control = MakeCard(Lang.Tr("Support"),
                                          Hint("Minerex Software Solutions"),
                                          Row(website, logs))
        Return Stack(card, support)
    End Function

    Private Function BuildAdmin() As Control
        Dim open As ModernButton = ActionButton(Lang.Tr("Open admin..."), Theme.IconLock,
                                                Sub() AdminDialog.ShowProtected(Owner),
                                                ButtonKind.Primary)
        Return Stack(MakeCard(Lang.Tr("Admin"),
                              Hint(Lang.Tr("Tools for Minerex Software Solutions: publishing updates and the administrator password. The administrator password is needed.")),
                              Row(open)))
    End Function

    '---------------------------------------------------------------------------------------
    ' Saving and cancelling
    '---------------------------------------------------------------------------------------

    Private Function IsDirty() As Boolean
        Dim s As AppSettings = Program.Settings
        ' Compares each control's value with the stored settings; any single difference counts as
        ' unsaved changes.
        Return chkRemember.Checked <> s.RememberValues OrElse
               chkUpdates.Checked <> s.UpdateCheckAtStart OrElse
               SelectedScheme <> s.ColourScheme OrElse
               Lang.Languages(Math.Max(0, cboLanguage.SelectedIndex)) <> s.Language
    End Function

    Private Sub SaveAndClose()
        Dim s As AppSettings = Program.Settings
        ' Snapshot of the stored flags, used to put them back if writing the file fails.
        Dim savedRemember = s.RememberValues, savedUpdates = s.UpdateCheckAtStart
        s.RememberValues = chkRemember.Checked
        s.UpdateCheckAtStart = chkUpdates.Checked
        ' The combo choice goes only into SelectedLanguage; the settings object receives just the
        ' two flags.
        SelectedLanguage = Lang.Languages(Math.Max(0, cboLanguage.SelectedIndex))
        Try
            ' The two flags above are already assigned before Save runs. If Save throws, they
            ' go back to their saved values, the page stays open and Finished is not raised.
            s.Save()
        Catch ex As Exception
            s.RememberValues = savedRemember
            s.UpdateCheckAtStart = savedUpdates
            MessageDialog.Show(Owner,
                               Lang.Tr("The settings could not be saved.") & Environment.NewLine &
                               Environment.NewLine & ex.Message,
                               Lang.Tr("Settings"),
                               MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            Return
        End Try
        ' --- Saved changes stay even when the tab is left without asking again ---
        _saved = True
        ' Only reached when Save succeeded; a failure returns above with the page still open.
        RaiseEvent Finished(Me, True)
    End Sub

    Public Overrides Function CanLeave() As Boolean
        ' After a successful save nothing is pending, so no question is asked.
        If _saved Then Return True
        If IsDirty() Then
            ' Button2 makes No the default, so pressing Enter keeps the user on the page with
            ' their edits.
            If MessageDialog.Show(Owner,
                                  Lang.Tr("Close without saving the changes?"),
                                  Lang.Tr("Settings"), MessageBoxButtons.YesNo,
                                  MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Return False
            End If
        End If
        ' --- Abandon the unsaved changes before leaving ---
        SelectedScheme = Program.Settings.ColourScheme
        SelectedLanguage = Program.Settings.Language
        Return True
    End Function

    '---------------------------------------------------------------------------------------
    ' Building blocks
    '---------------------------------------------------------------------------------------

    Private Shared Function MakeCard(cardTitle As String, ParamArray items As Control()) As Control
        ' An empty title skips the heading, as the About card does; items are added in the order
        ' given.
        Dim card As New SettingsCard(TextWidth)
        If cardTitle <> "" Then
            Dim heading As Label = Theme.MakeSectionLabel(cardTitle)
            heading.Margin = New Padding(0, 0, 0, 10)
            ' Headings take the brand accent colour rather than the theme's section colour.
            heading.ForeColor = Brand.Accent()
            card.Controls.Add(heading)
        End If
        For Each item In items
            card.Controls.Add(item)
        Next
        Return card
    End Function

    Private Shared Function Stack(ParamArray items As Control()) As Control
        ' Auto-sized top-down stack so a page's height grows with its cards and the host can
        ' scroll.
        Dim stackPanel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown,
                                                    .WrapContents = False,
                                                    .AutoSize = True,
                                                    .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                                    .Margin = New Padding(0),
                                                    .BackColor = Theme.Canvas}
        For Each item In items
            stackPanel.Controls.Add(item)
        Next
        Return stackPanel
    End Function

    Private Shared Function Row(ParamArray items As Control()) As Control
        ' Wraps buttons onto a new line once they pass TextWidth; a maximum height of 0 leaves
        ' height unlimited.
        Dim rowPanel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.LeftToRight,
                                                  .WrapContents = True,
                                                  .AutoSize = True,
                                                  .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                                  .Margin = New Padding(0, 2, 0, 6),
                                                  .MaximumSize = New Size(TextWidth, 0),
                                                  .BackColor = Theme.Surface}
        For Each item In items
            rowPanel.Controls.Add(item)
        Next
        Return rowPanel
    End Function

    Private Shared Function Hint(hintText As String) As Label
        ' A maximum height of 0 means no height limit, so the auto-sized label wraps at TextWidth
        ' and grows downward.
        Dim hintLabel As Label = Theme.MakeLabel(hintText, True)
        hintLabel.MaximumSize = New Size(TextWidth, 0)
        hintLabel.Margin = New Padding(0, 0, 0, 10)
        Return hintLabel
    End Function

    Private Shared Function ActionButton(buttonText As String, glyph As String,
                                         clickAction As Action,
                                         Optional kind As ButtonKind = ButtonKind.Secondary) As ModernButton
        Dim b As ModernButton = ModernButton.Create(buttonText, kind, glyph)
        b.Margin = New Padding(0, 0, 10, 4)
        ' The lambda drops the event arguments so callers pass a plain Action.
        AddHandler b.Click, Sub() clickAction()
        Return b
    End Function

    ''' <summary>
    ''' Applies the shared checkbox look and the starting value; the same width limit lets long
    ''' captions wrap.
    ''' </summary>
    Private Shared Sub SetupCheck(c As CheckBox, checkText As String, value As Boolean)
        c.Text = checkText
        c.Checked = value
        c.AutoSize = True
        c.MaximumSize = New Size(TextWidth, 0)
        c.Font = Theme.BodyFont
        c.ForeColor = Theme.Ink
        c.Margin = New Padding(0, 0, 0, 8)
    End Sub

End Class
