''' <summary>
''' Hosts the program's pages in one window and switches among them; the navigation pane, menu, top
''' bar and keyboard shortcuts all lead into ShowPage or the same few Show and NewPatient methods.
''' ShowPage keeps a single current page and asks it through CanLeave whether it may be left, unless
''' forced. It adds and DPI-scales a page the first time it is shown, and removes and disposes the
''' settings page whenever it is left. Colour scheme and language changes are not applied in place:
''' they are saved and the window is rebuilt through Program.RestartMainWindow, with the window
''' state passed on in Program.ResumeState. A start-up update check refreshes the version chip and
''' may open the update dialog once no other form is open.
''' </summary>
Public Class MainForm

    ''' <summary>
    ''' Set while the language box is put back to the saved language, so that its
    ''' SelectedIndexChanged handler does not start another appearance change.
    ''' </summary>
    Private _syncingLanguage As Boolean

    ''' <summary>
    ''' Built on first use and then kept. The settings page is the exception: it is disposed and set
    ''' back to Nothing each time it is left.
    ''' </summary>
    Private _infoPage As CalculationsInfoPage
    Private _overPage As OverRefractionPage
    Private _settingsPage As SettingsPage
    ''' <summary>
    ''' Page now on screen; Nothing only until the constructor's first ShowPage call.
    ''' </summary>
    Private _current As PageBase

    ''' <summary>
    ''' Result of the start-up update check; it stays Nothing unless the check returns an update,
    ''' which the version chip then offers.
    ''' </summary>
    Private _update As UpdateInfo

    ''' <summary>
    ''' Ids shared by the navigation items, NavigateTo and the highlight chosen in ShowPage, so all
    ''' three must use the same values.
    ''' </summary>
    Private Const NavFitting As String = "fitting"
    Private Const NavInfo As String = "info"
    Private Const NavReset As String = "reset"
    Private Const NavOver As String = "over"
    Private Const NavSettings As String = "settings"
    Private Const NavAbout As String = "about"


    Public Sub New()
        ' Layout stays suspended while the menu, navigation and top bar are built;
        ' ResumeLayout(False) below does not force an immediate layout pass.
        SuspendLayout()
        AutoScaleDimensions = New SizeF(96, 96)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi

        Text = Program.ProductTitle
        Icon = Program.AppIcon
        Font = Theme.BodyFont
        BackColor = Theme.Canvas
        MinimumSize = New Size(960, 640)
        Size = New Size(1280, 840)
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True

        BuildMainMenu()
        BuildNavigation()
        BuildTopBar()

        ' Docked controls added later are docked first, so the menu takes its edge first, then the
        ' navigation, then the top bar, and _host fills whatever space is left.
        _host.Dock = System.Windows.Forms.DockStyle.Fill
        _host.BackColor = Theme.Canvas
        Controls.Add(_host)
        Controls.Add(_top)
        Controls.Add(_nav)
        Controls.Add(_menu)
        MainMenuStrip = _menu

        ResumeLayout(False)

        ' The heading shows the fitting page's prescription, so it is rebuilt every time that page
        ' raises Changed.
        AddHandler _fittingPage.Changed, Sub() RefreshHeading()
        ShowPage(_fittingPage, force:=True)
        RefreshHeading()
        RefreshVersionChip()
    End Sub

    Private Sub BuildNavigation()
        _nav.MarkTitle = "CL Fitting"
        _nav.AddItem(NavFitting, Lang.Tr("Fitting"), Theme.IconRuler, False, False)
        _nav.AddItem(NavOver, Lang.Tr("Toric over-refraction"), Theme.IconRefresh, False, False)
        _nav.AddItem(NavReset, Lang.Tr("New patient"), Theme.IconAdd, False, True)
        _nav.AddItem(NavInfo, Lang.Tr("About the calculations"), Theme.IconHelp, False, False)
        _nav.AddItem(NavSettings, Lang.Tr("Settings"), Theme.IconSettings, True, False)
        _nav.AddItem(NavAbout, Lang.Tr("About"), Theme.IconInfo, True, True)
        _nav.Logo = Program.LogoImage
        ' Every navigation click goes through NavigateTo, which maps the item id to a page or
        ' action.
        AddHandler _nav.ItemClicked, Sub(sender As Object, id As String) NavigateTo(id)
        ' The collapsed state is saved as soon as it changes; OnLoad applies it to the next
        ' window.
        AddHandler _nav.CollapsedChanged, Sub()
                                              Program.Settings.NavCollapsed = _nav.Collapsed
                                              Program.SaveSettingsQuietly()
                                          End Sub
    End Sub

    ''' <summary>
    ''' Ids that match no case are ignored.
    ''' </summary>
    Private Sub NavigateTo(ByVal id As String)
        Select Case id
            Case NavFitting
                ShowPage(_fittingPage)
            Case NavInfo
                ShowCalculationsInfo()
            Case NavOver
                ShowOverRefraction()
            Case NavReset
                NewPatient()
            Case NavSettings
                ShowSettings()
            Case NavAbout
                ShowAbout()
        End Select
    End Sub

    Private Sub BuildTopBar()
        ' Clicking the heading returns to the fitting page, but only if the current page's
        ' CanLeave allows it.
        AddHandler _top.HeadingClicked, Sub() ShowPage(_fittingPage)

        schemePicker.Margin = New Padding(0, 3, 14, 0)
        ' A scheme choice keeps the saved language, so only the scheme differs when
        ' ApplyAppearance compares them.
        AddHandler schemePicker.SchemeChosen, Sub(sender As Object, scheme As ColourScheme)
                                                  ApplyAppearance(scheme, Program.Settings.Language)
                                              End Sub
        _top.AddControl(schemePicker)

        ' Without an icon font the label has empty text and the body font, so it takes almost no
        ' room.
        Dim globe As New Label With {.AutoSize = True, .Margin = New Padding(0, 9, 4, 0),
                                     .ForeColor = Theme.Muted, .Text = If(Theme.IconFont Is Nothing, "", ChrW(&HE774)),
                                     .Font = If(Theme.IconFont, Theme.BodyFont)}
        _top.AddControl(globe)

        cboLanguage.DropDownStyle = ComboBoxStyle.DropDownList
        cboLanguage.Font = Theme.BodyFont
        cboLanguage.Width = 130
        cboLanguage.Margin = New Padding(0, 4, 6, 0)
        For Each language As AppLanguage In Lang.Languages
            cboLanguage.Items.Add(Lang.LanguageName(language))
        Next
        ' The list index matches the position in Lang.Languages, which the change handler below
        ' relies on when it maps the index back.
        cboLanguage.SelectedIndex = Array.IndexOf(Lang.Languages, Program.Settings.Language)
        chipTip.SetToolTip(cboLanguage, Lang.Tr("Language"))
        AddHandler cboLanguage.SelectedIndexChanged, Sub()
                                                         ' Skips the change made while _syncingLanguage is
                                                         ' set and the case where nothing is selected (index
                                                         ' -1).
                                                         If _syncingLanguage OrElse cboLanguage.SelectedIndex < 0 Then Return
                                                         ApplyAppearance(Program.Settings.ColourScheme, Lang.Languages(cboLanguage.SelectedIndex))
                                                     End Sub
        _top.AddControl(cboLanguage)

        ' Passes any update already found, so the dialog opens with it.
        AddHandler versionChip.Click, Sub() CheckForUpdates(_update)
        _top.AddChip(versionChip)
    End Sub

    ''' <summary>
    ''' Does nothing when both values equal the saved ones; otherwise it saves them and rebuilds the
    ''' window.
    ''' </summary>
    Private Sub ApplyAppearance(ByVal scheme As ColourScheme, ByVal language As AppLanguage)
        If scheme = Program.Settings.ColourScheme AndAlso language = Program.Settings.Language Then Return
        ' From any page other than fitting, info or over-refraction, it first tries to switch to
        ' the fitting page. If that page refuses to be left, the language box is put back and
        ' nothing is saved.
        If Not ReferenceEquals(_current, _fittingPage) AndAlso Not ReferenceEquals(_current, _infoPage) _
            AndAlso Not ReferenceEquals(_current, _overPage) AndAlso Not ShowPage(_fittingPage) Then
            _syncingLanguage = True
            cboLanguage.SelectedIndex = Array.IndexOf(Lang.Languages, Program.Settings.Language)
            _syncingLanguage = False
            Return
        End If

        Program.Settings.ColourScheme = scheme
        Program.Settings.Language = language
        ' RestoreWindowPlacement in the rebuilt window reads this to keep a maximised window
        ' maximised.
        Program.ResumeState = Me.WindowState
        Program.SaveSettingsQuietly()
        ' Deferred with BeginInvoke so the restart runs after the current event handler, such as
        ' the combo box change, has returned.
        BeginInvoke(New Action(Sub() Program.RestartMainWindow(Me, scheme, language)))
    End Sub

    Private Sub BuildMainMenu()
        _menu.Dock = System.Windows.Forms.DockStyle.Top
        _menu.Font = Theme.BodyFont
        _menu.Padding = New Padding(8, 3, 0, 3)
        _menu.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden

        ' ShortcutKeyDisplayString only shows the text; F1, Ctrl+N and Ctrl+, are acted on in
        ' ProcessCmdKey.
        Dim file As ToolStripMenuItem = TopMenu(Lang.Tr("File"))
        MenuItem(file, Lang.Tr("New patient"), Sub() NewPatient(), "Ctrl+N")
        ' Copies from the over-refraction page if it is current. From any other page it first
        ' switches to the fitting page and copies only if that switch is allowed.
        MenuItem(file, Lang.Tr("Copy results"), Sub()
                                                    If ReferenceEquals(_current, _overPage) Then
                                                        _overPage.CopyResults()
                                                    ElseIf ShowPage(_fittingPage) Then
                                                        _fittingPage.CopyResults()
                                                    End If
                                                End Sub, "Ctrl+C")
        file.DropDownItems.Add(New ToolStripSeparator)
        MenuItem(file, Lang.Tr("Exit"), Sub() Close(), "Alt+F4")

        Dim view As ToolStripMenuItem = TopMenu(Lang.Tr("View"))
        MenuItem(view, Lang.Tr("Fitting"), Sub() ShowPage(_fittingPage))
        MenuItem(view, Lang.Tr("Soft toric over-refraction"), Sub() ShowOverRefraction())
        MenuItem(view, Lang.Tr("About the calculations"), Sub() ShowCalculationsInfo(), "F1")

        Dim settings As ToolStripMenuItem = TopMenu(Lang.Tr("Settings"))
        MenuItem(settings, Lang.Tr("Settings"), Sub() ShowSettings(), "Ctrl+,")
        settings.DropDownItems.Add(New ToolStripSeparator)
        MenuItem(settings, Lang.Tr("Appearance and language"), Sub() ShowSettings("appearance"))
        MenuItem(settings, Lang.Tr("Admin"), Sub() ShowSettings("admin"))

        Dim help As ToolStripMenuItem = TopMenu(Lang.Tr("About"))
        MenuItem(help, Lang.Tr("About {0}", Program.ProductTitle), Sub() ShowAbout())
        MenuItem(help, Lang.Tr("About the calculations"), Sub() ShowCalculationsInfo())
        MenuItem(help, Lang.Tr("Association of Contact Lens Manufacturers"), Sub() Program.OpenUrl(Program.AclmUrl))
        MenuItem(help, Lang.Tr("Licence agreement"), Sub()
                                                         Using licence As New EulaForm
                                                             licence.ShowDialog(Me)
                                                         End Using
                                                     End Sub)
        help.DropDownItems.Add(New ToolStripSeparator)
        MenuItem(help, Lang.Tr("Check for updates"), Sub() CheckForUpdates())
        MenuItem(help, "www.minerex-software-solutions.com", Sub() Program.OpenUrl(Program.Website))

        Theme.StyleMenu(_menu)
        _menu.BackColor = Theme.Surface
    End Sub

    Private Function TopMenu(ByVal text As String) As ToolStripMenuItem
        Dim item As New ToolStripMenuItem(text)
        _menu.Items.Add(item)
        Return item
    End Function

    ''' <summary>
    ''' Each action is wrapped so that an exception is reported through Program.ShowError instead of
    ''' leaving the Click handler.
    ''' </summary>
    Private Function MenuItem(ByVal parent As ToolStripMenuItem, ByVal text As String,
                              ByVal action As System.Action, Optional ByVal shortcut As String = "") As ToolStripMenuItem
        Dim item As New ToolStripMenuItem(text) With {.ShortcutKeyDisplayString = shortcut}
        AddHandler item.Click, Sub()
                                   Try
                                       action()
                                   Catch ex As System.Exception
                                       Program.ShowError(ex)
                                   End Try
                               End Sub
        parent.DropDownItems.Add(item)
        Return item
    End Function

    ''' <summary>
    ''' Returns True when the page ends up current (including when it already was), and False when
    ''' the current page's CanLeave refuses. force skips that check.
    ''' </summary>
    Private Function ShowPage(ByVal page As PageBase, Optional ByVal force As Boolean = False) As Boolean
        If ReferenceEquals(page, _current) Then Return True
        If Not force AndAlso _current IsNot Nothing AndAlso Not _current.CanLeave Then Return False

        Dim previous = _current
        _host.SuspendLayout()
        ' First showing only. The page is scaled by DeviceDpi / 96, e.g. 144 DPI gives 1.5, while
        ' ratios within 0.01 of 1 are left alone. Scaled is set either way, so a page is never
        ' scaled twice.
        If page.Parent Is Nothing Then
            Dim ratio = DeviceDpi / 96.0F
            If Not page.Scaled AndAlso Math.Abs(ratio - 1.0F) > 0.01F Then page.Scale(New SizeF(ratio, ratio))
            page.Scaled = True
            _host.Controls.Add(page)
            Theme.StyleStandardControls(page)
        End If
        page.Visible = True
        page.BringToFront()
        If previous IsNot Nothing Then previous.Visible = False
        _current = page
        _host.ResumeLayout(True)
        ' Picks the navigation item to highlight. Any SettingsPage maps to the settings item, and
        ' pages with no match clear the highlight.
        _nav.SelectedId = If(ReferenceEquals(page, _fittingPage), NavFitting,
                             If(ReferenceEquals(page, _overPage), NavOver,
                                If(ReferenceEquals(page, _infoPage), NavInfo,
                                   If(TypeOf page Is SettingsPage, NavSettings, ""))))

        ' Called after the page is visible and the layout has resumed, so it sees the page's final
        ' size.
        page.OnShownPage()

        ' A settings page is never kept hidden. Leaving it removes and disposes it, and the next
        ' ShowSettings builds a new one.
        If previous IsNot Nothing AndAlso ReferenceEquals(previous, _settingsPage) Then CloseSettingsPage()
        Return True
    End Function

    ''' <summary>
    ''' The field is cleared before the removal so that no later call finds this page. Dispose is
    ''' deferred with BeginInvoke so it runs only after the current call chain has returned.
    ''' </summary>
    Private Sub CloseSettingsPage()
        Dim page = _settingsPage
        _settingsPage = Nothing
        If page IsNot Nothing Then
            RemoveHandler page.Finished, AddressOf SettingsFinished
            _host.Controls.Remove(page)
            BeginInvoke(New Action(Sub() page.Dispose()))
        End If
    End Sub

    Friend Sub ShowCalculationsInfo()
        If _infoPage Is Nothing Then
            _infoPage = New CalculationsInfoPage
            ' The page's back request returns to the fitting page.
            AddHandler _infoPage.BackRequested, Sub() ShowPage(_fittingPage)
        End If
        ShowPage(_infoPage)
    End Sub

    Friend Sub ShowOverRefraction()
        If _overPage Is Nothing Then
            ' The over-refraction page is given the fitting page as its FittingSource.
            _overPage = New OverRefractionPage With {.FittingSource = _fittingPage}
        End If
        ShowPage(_overPage)
    End Sub

    Friend Sub ShowAbout()
        Using about As New AboutForm
            about.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Resets whichever of the over-refraction and fitting pages is current. From any other page it
    ''' first switches to the fitting page, and only if that switch is allowed.
    ''' </summary>
    Friend Sub NewPatient()
        If ReferenceEquals(_current, _overPage) Then
            _overPage.ResetAll()
        ElseIf ShowPage(_fittingPage) Then
            _fittingPage.ResetAll()
        End If
    End Sub

    Private Sub RefreshHeading()
        ' Vertex distance uses the invariant culture and no decimals, so 12.4 shows as "12"
        ' whatever the user's locale.
        _top.SetHeading(_fittingPage.PrescriptionSummary(),
                        Lang.Tr("Vertex distance {0} mm", _fittingPage.VertexDistance.ToString("0",
                        System.Globalization.CultureInfo.InvariantCulture)), "Rx", Brand.Blue)
    End Sub

    Private Sub RefreshVersionChip()
        If _update IsNot Nothing Then
            versionChip.Text = Lang.Tr("Update {0} available", _update.VersionText)
            versionChip.State = ChipState.Warning
            chipTip.SetToolTip(versionChip, Lang.Tr("Click to install the new version."))
        Else
            versionChip.Text = Lang.Tr("Version {0}", UpdateService.CurrentVersionText)
            versionChip.State = ChipState.Neutral
            chipTip.SetToolTip(versionChip, Lang.Tr("Click to check for updates."))
        End If
    End Sub

    ''' <summary>
    ''' Runs each time a window handle is created, after the base class has raised HandleCreated.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        Theme.ApplyTitleBar(Me)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' Styles the form's controls before the base OnLoad raises Load.
        Theme.StyleStandardControls(Me)
        MyBase.OnLoad(e)
        RestoreWindowPlacement()
        _nav.Collapsed = Program.Settings.NavCollapsed
    End Sub

    ''' <summary>
    ''' ResumeState is read once and cleared, so only the first window after a restart uses it.
    ''' </summary>
    Private Sub RestoreWindowPlacement()
        Dim requestedState = Program.ResumeState
        Program.ResumeState = Nothing
        Dim savedBounds As Rectangle = Program.Settings.WindowBounds
        ' Saved bounds are used only if some screen's working area overlaps them by at least 200
        ' by 150 pixels. Bounds on a screen that is no longer present therefore fall back to the
        ' centred start.
        If Not savedBounds.IsEmpty AndAlso Screen.AllScreens.Any(
           Function(s) s.WorkingArea.IntersectsWith(savedBounds) AndAlso
                       Rectangle.Intersect(s.WorkingArea, savedBounds).Width >= 200 AndAlso
                       Rectangle.Intersect(s.WorkingArea, savedBounds).Height >= 150) Then
            StartPosition = FormStartPosition.Manual
            Me.Bounds = savedBounds
        End If
        ' After a restart only a maximised state is carried over; any other passed state leaves
        ' the window normal and ignores the saved maximised flag.
        If requestedState.HasValue Then
            If requestedState.Value = System.Windows.Forms.FormWindowState.Maximized Then WindowState = System.Windows.Forms.FormWindowState.Maximized
        ElseIf Program.Settings.WindowMaximised Then
            WindowState = System.Windows.Forms.FormWindowState.Maximized
        End If
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        SplashForm.Finish(Me, False)
        ' Fire-and-forget: the method is Async Sub and handles its own errors.
        CheckForUpdatesInBackground()
    End Sub

    ''' <summary>
    ''' Handled keys return True so the focused control never receives them. Ctrl+Shift+U is
    ''' reachable only here and has no menu entry.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Select Case keyData
            Case System.Windows.Forms.Keys.F1 : ShowCalculationsInfo() : Return True
            Case System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N : NewPatient() : Return True
            Case System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Oemcomma : ShowSettings() : Return True
            Case System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.U : PublishUpdateDialog.ShowProtected(Me) : Return True
            Case Else : Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Only the UserClosing reason is checked against CanLeave; other close reasons go straight
        ' on to saving.
        If e.CloseReason = CloseReason.UserClosing AndAlso _current IsNot Nothing AndAlso Not _current.CanLeave Then
            e.Cancel = True
            Return
        End If
        MyBase.OnFormClosing(e)
        If Not e.Cancel Then
            With Program.Settings
                .WindowMaximised = Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
                ' When the window is maximised or minimised, RestoreBounds gives its normal size,
                ' which is what is stored. Empty sizes are not saved.
                Dim restored As Rectangle = If(Me.WindowState = System.Windows.Forms.FormWindowState.Normal, Me.Bounds, Me.RestoreBounds)
                If restored.Width > 0 AndAlso restored.Height > 0 Then .WindowBounds = restored
            End With
            Program.SaveSettingsQuietly()
        End If
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        chipTip.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' A new settings page is built only if the current page may be left. The forced ShowPage then
    ''' skips a second CanLeave check. An existing settings page is just shown, and the start page
    ''' is selected if one is given.
    ''' </summary>
    Friend Sub ShowSettings(Optional ByVal startPage As String = "")
        If _settingsPage Is Nothing Then
            If _current Is Nothing OrElse _current.CanLeave Then
                _settingsPage = New SettingsPage(Me, startPage)
                AddHandler _settingsPage.Finished, AddressOf SettingsFinished
                ShowPage(_settingsPage, force:=True)
            End If
        Else
            If ShowPage(_settingsPage) AndAlso startPage <> "" Then _settingsPage.SelectPage(startPage)
        End If
    End Sub

    ''' <summary>
    ''' The selections are read before the page is detached and disposed.
    ''' </summary>
    Private Sub SettingsFinished(ByVal sender As Object, ByVal saved As Boolean)
        Dim page = _settingsPage
        If page Is Nothing Then Return
        Dim scheme = page.SelectedScheme
        Dim language = page.SelectedLanguage
        ' Clearing the field before ShowPage makes its CloseSettingsPage call find nothing, so the
        ' removal and deferred dispose below are the only ones.
        _settingsPage = Nothing
        RemoveHandler page.Finished, AddressOf SettingsFinished
        ' Forced, so the return to the fitting page never depends on that page's CanLeave.
        ShowPage(_fittingPage, force:=True)
        _host.Controls.Remove(page)
        BeginInvoke(New Action(Sub() page.Dispose()))
        ' The window is rebuilt only when the user saved and the scheme or language really
        ' changed. The current window state is carried over as in ApplyAppearance.
        If saved AndAlso (scheme <> Program.Settings.ColourScheme OrElse
                          language <> Program.Settings.Language) Then
            Program.Settings.ColourScheme = scheme
            Program.Settings.Language = language
            Program.ResumeState = Me.WindowState
            Program.SaveSettingsQuietly()
            Program.RestartMainWindow(Me, scheme, language)
        End If
    End Sub

    ''' <summary>
    ''' owner lets another form own the dialog; by default this window does.
    ''' </summary>
    Friend Sub CheckForUpdates(Optional ByVal info As UpdateInfo = Nothing,
                               Optional ByVal owner As System.Windows.Forms.IWin32Window = Nothing)
        Using dialog As New UpdateDialog(info)
            ' OK means the installer has started. The main window closes only once the dialog has
            ' really closed, so that Run in Program.Main returns and the program ends.
            If dialog.ShowDialog(If(owner, Me)) = DialogResult.OK Then Close()
        End Using
    End Sub

    ''' <summary>
    ''' Does nothing unless checking at start is enabled. Failures are logged and otherwise ignored.
    ''' </summary>
    Private Async Sub CheckForUpdatesInBackground()
        If Not Program.Settings.UpdateCheckAtStart Then Return
        Dim info As UpdateInfo
        Try
            info = Await UpdateService.CheckAsync(Nothing)
        Catch ex As System.Exception
            Log.Warn("Update check at start-up: " & ex.Message)
            Return
        End Try
        ' The window may have been closed or hidden, for example by a restart, while the check was
        ' running.
        If info Is Nothing OrElse IsDisposed OrElse Not Visible Then Return
        _update = info
        RefreshVersionChip()
        ' A skipped version still shows on the chip; only the automatic dialog is left out.
        If String.Equals(info.VersionText, Program.Settings.UpdateSkipVersion,
                         StringComparison.OrdinalIgnoreCase) Then Return
        ' Waits in 2-second steps until this window owns no forms and no other form is open, e.g.
        ' while the About dialog is showing.
        Do While OwnedForms.Length > 0 OrElse Application.OpenForms.Count > 1
            Await System.Threading.Tasks.Task.Delay(2000)
            If IsDisposed OrElse Not Visible Then Return
        Loop
        CheckForUpdates(info)
    End Sub

End Class
