''' <summary>One test for each job the program offers (J1-J17), through its own classes.</summary>
Public Class JobTests

    ''' <summary>
    ''' Shows the window and pumps messages for 300 ms so that its load and first layout have run
    ''' before the test looks at its controls; the caller owns the form and most callers dispose it
    ''' through Using.
    ''' </summary>
    Private Shared Function Shown() As MainForm
        Dim main As New MainForm()
        main.Show()
        Pump(300)
        Return main
    End Function

    ''' <summary>
    ''' Reads the text drawn in the one TopBar from its private field, so the heading is checked as
    ''' the bar holds it rather than through any label.
    ''' </summary>
    Private Shared Function Heading(main As MainForm) As String
        Return CStr(PrivateField(Find(Of TopBar)(main).Single(), "_heading"))
    End Function

    ''' <summary>
    ''' Reads the settings file from disk, so assertions see what was actually written and not the
    ''' in-memory AppSettings.
    ''' </summary>
    Private Shared Function SettingsText() As String
        Return File.ReadAllText(AppSettings.SettingsFile)
    End Function

    <Fact>
    Public Sub J01_StartShowsSplashThenMainWindowFromTheSettingsFile()
        Harness.Start("re_sph=-2.5" & vbLf & "remember_values=1" & vbLf)
        ' The clock starts before ShowNow, so 1800 minus the elapsed time is whatever is left of
        ' the first 1.8 s after the splash appeared.
        Dim clock = Stopwatch.StartNew()
        SplashForm.ShowNow()
        Dim splash = Application.OpenForms.OfType(Of SplashForm)().Single()
        Using main As New MainForm()
            SplashForm.Finish(main)
            ' At the 1.8 s mark the splash must still be open even though Finish was already
            ' called; the next wait then allows up to 3 s more for it to close.
            Pump(CInt(1800 - clock.ElapsedMilliseconds))
            Assert.False(splash.IsDisposed)
            Pump(3000, Function() splash.IsDisposed)
            Assert.True(splash.IsDisposed)
            Assert.Single(Find(Of MenuStrip)(main))
            Assert.Single(Find(Of NavRail)(main))
            Dim top = Find(Of TopBar)(main).Single()
            ' Only the right sphere of -2.5 was given, so the right eye shows as DS with no
            ' cylinder and the left eye, left at zero, shows as "Pl DS".
            Assert.Equal("R  -2.50 DS      L  Pl DS", Heading(main))
            Assert.Equal("Vertex distance 12 mm", CStr(PrivateField(top, "_subheading")))
            Assert.Single(Find(Of SchemePicker)(top))
            Assert.Contains("Version 1.0.0", Texts(top))
            Assert.Equal(-2.5D, Find(Of FittingPage)(main).Single().Input(0).Sphere)
        End Using
    End Sub

    <Fact>
    Public Sub J02_FittingWorksEveryResultOutAgainOnEachChange()
        Harness.Start()
        Using main = Shown()
            Dim page = Find(Of FittingPage)(main).Single()
            ' "Pl" is the description of a box holding zero, so the first such box on a fresh page
            ' is the right sphere.
            Dim sphere = Find(Of StepValue)(page).First(Function(b) b.AccessibleDescription = "Pl")
            sphere.Focus()
            TypeValue(sphere, "-4")
            ' Tab from the sphere moves focus to the next box, which the following line picks up
            ' as the cylinder.
            Press(page, Keys.Tab)
            Dim cylinder = Find(Of StepValue)(page).Single(Function(b) b.Focused)
            TypeValue(cylinder, "-2")
            ' Up, one wheel notch down and PageDown together take the typed -2 to the -3 asserted
            ' below.
            Press(cylinder, Keys.Up)
            Wheel(cylinder, -120)
            Press(cylinder, Keys.PageDown)
            Dim r = page.Result(0)
            Assert.Equal(-3D, cylinder.Value)
            ' Worked through: mean spectacle sphere -4 + (-3)/2 = -5.5; at 12 mm that is -5.5 / (1
            ' - 0.012 × -5.5) = -5.5 / 1.066 ≈ -5.16 at the eye, which rounds to the -5.25 soft
            ' power.
            Assert.Equal(-5.5, r.MeanSphereSpectacle)
            Assert.Equal(-5.16, r.MeanSphereOcular)
            Assert.Equal(-5.25, r.SoftPower)
            ' Each meridian goes to the eye on its own: -4 becomes ≈ -3.82 and -7 becomes ≈ -6.46,
            ' a difference of ≈ -2.64 that rounds to -2.75; a -3 cylinder is also above the -2.25
            ' limit the rule tests show for a toric RGP.
            Assert.Equal(-2.75, r.ToricCylinder)
            Assert.True(r.SuggestToricRgp)
            Assert.Equal("R  -4.00 / -3.00 × 180      L  Pl DS", Heading(main))
            Assert.Contains("-5.16", Texts(page))
        End Using
    End Sub

    <Fact>
    Public Sub J03_CopyResultsPutsTheResultsTextOnTheClipboard()
        Harness.Start("re_sph=-3" & vbLf & "remember_values=1" & vbLf)
        Using main = Shown()
            Dim page = Find(Of FittingPage)(main).Single()
            ' The clipboard is overwritten first so that stale content from an earlier run cannot
            ' satisfy the assertion.
            Clipboard.SetText("nothing")
            Button(page, "Copy results").PerformClick()
            Assert.Contains("R  BOZR 7.50   TD 9.30   -3.00", Clipboard.GetText())
            Clipboard.SetText("nothing")
            main.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().First().DropDownItems.OfType(Of ToolStripMenuItem)().
                Single(Function(i) i.Text = "Copy results").PerformClick()
            ' Lines after the first of the copied text must match ResultsText exactly, proving the
            ' menu item copies the same results as the page button.
            Assert.Equal(page.ResultsText().Split(CChar(vbLf)).Skip(1), Clipboard.GetText().Split(CChar(vbLf)).Skip(1))
        End Using
    End Sub

    <Fact>
    Public Sub J04_NewPatientResetsOnlyThePageOnScreen()
        Harness.Start("remember_values=1" & vbLf & "re_sph=-2" & vbLf & "re_cyl=-1" & vbLf & "re_axis=90" & vbLf &
                      "re_k1=7.8" & vbLf & "le_rotation=10" & vbLf & "vertex_distance=14" & vbLf & "or_re_lens_sph=-3" & vbLf)
        Using main = Shown()
            Dim page = Find(Of FittingPage)(main).Single()
            ' Over-refraction is put on screen, so the first NewPatient must clear only that page
            ' and leave the fitting's -2 sphere in place.
            main.ShowOverRefraction()
            Dim over = Find(Of OverRefractionPage)(main).Single()
            Assert.Contains("Soft toric lens being worn: -3.00 DS", over.ResultsText())
            main.NewPatient()
            Assert.Contains("Soft toric lens being worn: Pl DS", over.ResultsText())
            Assert.Equal(-2D, page.Input(0).Sphere)
            ' With the calculations page on screen, NewPatient still acts on the fitting: it shows
            ' that page again and resets both eyes to the defaults checked below, including the 12
            ' mm vertex distance.
            main.ShowCalculationsInfo()
            main.NewPatient()
            Assert.True(page.Visible)
            For eye = 0 To 1
                Dim e = page.Input(eye)
                Assert.Equal({0D, 0D, 180D, 7.5D, 7.5D, 0D}, {e.Sphere, e.Cylinder, e.Axis, e.K1, e.K2, e.Rotation})
            Next
            Assert.Equal(12D, page.VertexDistance)
        End Using
    End Sub

    <Fact>
    Public Sub J05_ValuesWindowAndNavRailAreRememberedForTheNextStart()
        Harness.Start("remember_values=1" & vbLf)
        Dim main = Shown()
        ' Setting Value through code, not typing, is enough for the page to keep the value that
        ' Close later saves.
        Find(Of StepValue)(Find(Of FittingPage)(main).Single()).First(Function(b) b.AccessibleDescription = "Pl").Value = -1.25D
        Find(Of NavRail)(main).Single().Collapsed = True
        ' The collapsed state is in the file before Close, so the rail writes its setting as soon
        ' as it changes.
        Assert.Contains("nav_collapsed=1", SettingsText())
        main.Bounds = New Rectangle(50, 60, 1000, 700)
        ' The window bounds are read back from the file after Close, so closing is what stores
        ' them.
        main.Close()
        Dim saved = AppSettings.Load()
        Assert.Equal(-1.25D, saved.Eyes(0).Sphere)
        Assert.Equal(New Rectangle(50, 60, 1000, 700), saved.WindowBounds)
        Assert.True(saved.NavCollapsed)
        ' The same file with remember_values=0 makes a new page ignore the saved -1.25 and start
        ' at zero.
        Harness.Start(SettingsText().Replace("remember_values=1", "remember_values=0"))
        Using page As New FittingPage()
            Assert.Equal(0D, page.Input(0).Sphere)
        End Using
    End Sub

    <Fact>
    Public Sub J06_OverRefractionWorksTheNewToricLensFromTheFitting()
        ' A right eye of -2/-1.5 × 90 rotating 10° is the input that From fitting copies into the
        ' over-refraction page.
        Harness.Start("remember_values=1" & vbLf & "re_sph=-2" & vbLf & "re_cyl=-1.5" & vbLf & "re_axis=90" & vbLf & "re_rotation=10" & vbLf)
        Using main = Shown()
            main.ShowOverRefraction()
            Dim over = Find(Of OverRefractionPage)(main).Single()
            Button(over, "From fitting").PerformClick()
            ' The 10° rotation is added to the 90° axis, so the lens to order is written × 100
            ' while the page still shows the measured 90 with its rotation.
            Assert.Contains("New soft toric lens: -2.00 / -1.50 × 100", over.ResultsText())
            Assert.Contains("90  (10° L)", Texts(over))
            Clipboard.SetText("nothing")
            Button(over, "Copy results").PerformClick()
            Assert.Contains("New soft toric lens: -2.00 / -1.50 × 100", Clipboard.GetText())
            Button(over, "Reset all").PerformClick()
            ' Reset all clears the lens taken from the fitting back to "Pl DS".
            Assert.Contains("New soft toric lens: Pl DS", over.ResultsText())
        End Using
    End Sub

    <Fact>
    Public Sub J07_AboutTheCalculationsOpensFromTheHelpButtonAndGoesBack()
        Harness.Start()
        Using main = Shown()
            Dim page = Find(Of FittingPage)(main).Single()
            Button(page, "About the calculations").PerformClick()
            Dim info = Find(Of CalculationsInfoPage)(main).Single()
            Assert.True(info.Visible)
            Assert.False(page.Visible)
            Button(info, "Back to fitting").PerformClick()
            Assert.True(page.Visible)
            ' F1 opens the same calculations page as the help button, from the fitting page it has
            ' just returned to.
            Press(main, Keys.F1)
            Assert.True(info.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub J08_SettingsAsksBeforeLeavingUnsavedChangesAndSaves()
        Harness.Start("remember_values=1" & vbLf)
        Using main = Shown()
            main.ShowSettings()
            Dim settings = Find(Of SettingsPage)(main).Single()
            ' Ctrl+Tab moves to the next section of the settings list, which must be the
            ' appearance and language section.
            Press(settings, Keys.Control Or Keys.Tab)
            Assert.Equal("Appearance and language", Find(Of SettingsNavItem)(settings).Single(Function(i) i.Selected).Text)
            Find(Of CheckBox)(settings).Single(Function(c) c.Text = "Open with the values entered last time").Checked = False
            Dim asked As String = Nothing
            ' WhenOpen queues an answer for the next MessageDialog, and it must be queued before
            ' Cancel because the question is shown modally and Cancel does not return until it is
            ' answered.
            WhenOpen(Of MessageDialog)(Sub(d)
                                           asked = Texts(d)
                                           Answer(d, "No")
                                       End Sub)
            ' Answering No to leaving without saving keeps the settings page on screen with the
            ' change still pending.
            Button(settings, "Cancel").PerformClick()
            Assert.Contains("Close without saving the changes?", asked)
            Assert.True(settings.Visible)
            ' Save writes the unticked box to the file and returns to the fitting page.
            Button(settings, "Save").PerformClick()
            Assert.Contains("remember_values=0", SettingsText())
            Assert.True(Find(Of FittingPage)(main).Single().Visible)
        End Using
    End Sub

    <Fact>
    Public Sub J09_SchemePickerRebuildsTheWindowInTheChosenPalette()
        Harness.Start()
        Dim main = Shown()
        ' Index 1 is the dark scheme; choosing it rebuilds the window, so the old form is disposed
        ' rather than recoloured.
        Find(Of SchemePicker)(main).Single().SelectedIndex = 1
        Pump(3000, Function() main.IsDisposed)
        Assert.True(main.IsDisposed)
        Assert.Same(Theme.Dark, Theme.Current)
        Assert.Contains("colour_scheme=dark", SettingsText())
        ' Theme.Current is shared by all tests, so it is set back to Light for the tests that
        ' follow.
        Theme.SetScheme(ColourScheme.Light)
    End Sub

    <Fact>
    Public Sub J10_LanguageListRebuildsTheWindowInThatLanguage()
        Harness.Start()
        Dim main = Shown()
        ' Index 1 of the TopBar's language list is French.
        Find(Of ComboBox)(Find(Of TopBar)(main).Single()).Single().SelectedIndex = 1
        Pump(3000, Function() main.IsDisposed)
        Assert.Equal(AppLanguage.French, Lang.Language)
        Assert.Contains("language=fr", SettingsText())
        ' A new MainForm is built only after the language is set, so its menu and page title come
        ' out in French.
        Using again As New MainForm()
            Assert.Equal("Fichier", again.MainMenuStrip.Items(0).Text)
            Assert.Equal("Adaptation de lentilles de contact", Find(Of FittingPage)(again).Single().Title)
        End Using
        ' Lang's language is shared, so English is restored for later tests.
        Lang.SetLanguage(AppLanguage.English)
    End Sub

    <Fact>
    Public Sub J11_AboutShowsTheArtAndVersionAndTheLicenceShowsEula()
        Harness.Start()
        Using about As New AboutForm()
            Assert.Single(Find(Of SplashArtPanel)(about))
            Assert.Contains("Version 1.0.0", Texts(about))
        End Using
        Using licence As New EulaForm()
            Dim text = Find(Of RichTextBox)(licence).Single().Text
            Assert.Contains("Licence agreement", text)
            Assert.Contains("Minerex Contact Lens Fitting Tool", text)
        End Using
    End Sub

    <Fact>
    Public Sub J12_CheckForUpdatesShowsTheNewVersionWithItsNotes()
        Harness.Start()
        Dim url As String = Nothing
        ' Serve publishes the release folder and returns its manifest address in url, which
        ' becomes the update address before the window is built.
        Using server = Serve(Release("9.0.0"), url)
            Program.Settings.UpdateUrl = url
            Using main = Shown()
                Dim shown As String = Nothing
                ' The filter hands this answer only to an UpdateDialog whose text says a version
                ' is available; answering Later closes it without installing.
                WhenOpen(Of UpdateDialog)(Sub(d)
                                              shown = Texts(d)
                                              Answer(d, "Later")
                                          End Sub, Function(d) Texts(d).Contains("available"))
                main.CheckForUpdates()
                Assert.Contains("Version 9.0.0 is available (you have 1.0.0).", shown)
                Assert.Contains("Faster fitting", shown)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub J13_UpdateCheckAtStartTurnsTheChipAndOpensTheDialog()
        Dim url As String = Nothing
        Using server = Serve(Release("9.0.0"), url)
            ' The harness is started after the server because the settings text needs the server's
            ' address.
            Harness.Start("update_check_at_start=1" & vbLf & "update_url=" & url & vbLf)
            Dim opened = False
            Dim notesShown = False
            WhenOpen(Of UpdateDialog)(Sub(d)
                                          opened = True
                                          ' The notes box is read while the dialog is still open,
                                          ' before Later closes it.
                                          notesShown = CType(PrivateField(d, "txtNotes"), Control).Visible
                                          Answer(d, "Later")
                                      End Sub)
            Using main = Shown()
                ' The check at start runs in the background, so the test waits up to 10 s for the
                ' dialog to open.
                Pump(10000, Function() opened)
                Assert.True(opened)
                Assert.True(notesShown)
                ' Besides opening the dialog, the check leaves its text on the TopBar.
                Assert.Contains("Update 9.0.0 available", Texts(Find(Of TopBar)(main).Single()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub J14_InstallDownloadsChecksAndStartsTheInstallerThenCloses()
        Harness.Start()
        Dim log = Path.Combine(UpdateService.DownloadFolder, "cmd.log")
        ' Any log from an earlier run is removed, so the file found later can only come from this
        ' install.
        If File.Exists(log) Then File.Delete(log)
        Dim url As String = Nothing
        Using server = Serve(Release("9.0.0"), url)
            ' The manifest is read once up front, and the same info is handed to CheckForUpdates
            ' so that no second fetch is needed.
            Dim info = Finish(UpdateService.ReadManifestAsync(url))
            Dim main As New MainForm()
            ' Two answers are queued: Yes for the confirmation MessageDialog and Install update
            ' for the update dialog.
            WhenOpen(Of MessageDialog)(Sub(d) Answer(d, "Yes"))
            WhenOpen(Of UpdateDialog)(Sub(d) Answer(d, "Install update"))
            ' The check starts from Shown so that it runs inside the message loop started below,
            ' as it would at a real start.
            AddHandler main.Shown, Sub() main.CheckForUpdates(info)
            ' The main window's message loop, as Program.Main runs it. A loop still running after 20 s
            ' is the program staying open: it is ended through a quit that no longer goes to main.
            Dim stayed = False
            Dim messageLoop As New ApplicationContext(main)
            Using limit As New Timer With {.Interval = 20000}
                AddHandler limit.Tick, Sub()
                                           stayed = True
                                           ' Clearing MainForm first stops the context from tying
                                           ' the exit to the form, so ExitThread ends the loop
                                           ' even if the form is still open.
                                           messageLoop.MainForm = Nothing
                                           Application.ExitThread()
                                       End Sub
                limit.Start()
                Application.Run(messageLoop)
            End Using
            ' False means the program quit on its own within the 20 s limit.
            Assert.False(stayed)
            ' The started command writes its log shortly after the program quits, so the test
            ' waits up to 5 s for the log to appear.
            Pump(5000, Function() File.Exists(log))
            Dim installer = Path.Combine(UpdateService.DownloadFolder, "ContactLensFittingTool-Setup-9.0.0.msi")
            ' The downloaded installer must hash to the manifest's Sha256.
            Assert.Equal(info.Sha256, UpdateService.FileSha256(installer))
            ' tests/run.sh gives the temp folder a name with "ë"; cmd reads the script in the OEM code page.
            Dim oem = Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage)
            Assert.Contains("msiexec.exe /i """ & installer, File.ReadAllText(log, oem))
        End Using
    End Sub

    <Fact>
    Public Sub J15_AdminSetsThisComputersPasswordAndGoesBackToTheBuiltInOne()
        Harness.Start()
        Dim admin = AdminSettings.Current
        ' A password set here makes HasOwnPassword true, and its hash is written into the admin
        ' file.
        admin.SetPassword("clinic-7")
        Assert.True(admin.HasOwnPassword)
        Assert.True(admin.CheckPassword("clinic-7"))
        Assert.Contains(admin.PasswordHash, File.ReadAllText(AdminSettings.AdminFile))
        ' After reset the built-in password applies again, so the one set above no longer passes.
        admin.ResetPassword()
        Assert.False(admin.HasOwnPassword)
        Assert.False(admin.CheckPassword("clinic-7"))
    End Sub

    <Fact>
    Public Sub J16_PublishWritesTheInstallerAndUpdateJsonForAnExistingInstaller()
        Dim url As String = Nothing
        Using server = Serve(Release("1.0.0"), url)
            Harness.Start("update_url=" & url & vbLf)
            ' One new folder receives the release; the built installer is placed in a second
            ' folder so that copying it is visible.
            Dim output = NewFolder()
            Dim msi = Path.Combine(NewFolder(), "built.msi")
            File.WriteAllText(msi, "an installer")
            Dim serverLine As String = Nothing
            ' Whatever MessageDialog WriteRelease shows is answered with OK.
            WhenOpen(Of MessageDialog)(Sub(d) Answer(d, "OK"))
            WhenOpen(Of PublishUpdateDialog)(
                Sub(d)
                    serverLine = Texts(d)
                    ' Increase bumps the version shown after the server's 1.0.0, so WriteRelease
                    ' receives 1.0.1 from txtVersion.
                    Button(d, "Increase").PerformClick()
                    CType(PrivateField(d, "txtOutput"), TextField).Text = output
                    ' WriteRelease is called directly with a small text file as the msi, skipping
                    ' the build, so only the copying and manifest writing are tested.
                    CallPrivate(d, "WriteRelease", msi, UpdateService.ParseVersion(CType(PrivateField(d, "txtVersion"), TextField).Text))
                    d.Close()
                End Sub, Function(d) Texts(d).Contains("The server has version"))
            PublishUpdateDialog.ShowUnlocked(Nothing)
            Assert.Contains("The server has version 1.0.0", serverLine)
            Dim copied = Path.Combine(output, "ContactLensFittingTool-Setup-1.0.1.msi")
            Dim info = UpdateService.ParseManifest(File.ReadAllText(Path.Combine(output, "update.json")), url)
            Assert.Equal("1.0.1", info.VersionText)
            ' The manifest's size and hash must both describe the copied file in the output
            ' folder, not the one it was copied from.
            Assert.Equal(New FileInfo(copied).Length, info.Size)
            Assert.Equal(UpdateService.FileSha256(copied), info.Sha256)
        End Using
    End Sub

    <Fact>
    Public Sub J16_BuildAndPublishBuildsChecksTheVersionAndWritesTheRelease()
        Harness.Start()
        ' A clone of the solution: the program, its stand-ins and the setup project.
        Dim root = Path.GetFullPath(Path.Combine(Program.AppFolder, "..", "..", "..", "..", ".."))
        Dim clone = NewFolder()
        For Each file In {"ContactLensFittingTool.sln", "stubs/DpiScaling.vb", "ContactLensFittingSetup/ContactLensFittingSetup.wixproj"}.
            Concat(Directory.GetFiles(Path.Combine(root, "ContactLensFittingTool"), "*", SearchOption.AllDirectories).
                   Select(Function(f) f.Substring(root.Length + 1)).Where(Function(f) Not f.Contains("bin/") AndAlso Not f.Contains("obj/")))
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(clone, file)))
            IO.File.Copy(Path.Combine(root, file), Path.Combine(clone, file))
        Next
        Dim output = NewFolder()
        Dim ready As String = Nothing
        WhenOpen(Of PublishUpdateDialog)(
            Sub(d)
                CType(PrivateField(d, "txtSolution"), TextField).Text = clone
                CType(PrivateField(d, "txtOutput"), TextField).Text = output
                CType(PrivateField(d, "txtVersion"), TextField).Text = "1.0.1"
                ' This answer is queued only once the publish dialog is open; it records the final
                ' message and closes the dialog, which ends ShowUnlocked.
                WhenOpen(Of MessageDialog)(Sub(m)
                                               ready = Texts(m)
                                               Answer(m, "OK")
                                               d.Close()
                                           End Sub)
                Button(d, "Build and publish").PerformClick()
            End Sub)
        PublishUpdateDialog.ShowUnlocked(Nothing)
        Assert.Contains("Version 1.0.1 is ready", ready)
        ' The build writes the new version into the cloned project file.
        Assert.Contains("<Version>1.0.1</Version>", File.ReadAllText(Path.Combine(clone, "ContactLensFittingTool", "ContactLensFittingTool.vbproj")))
        ' The address only serves to resolve the download address; nothing is fetched, since only
        ' the version and hash are checked.
        Dim info = UpdateService.ParseManifest(File.ReadAllText(Path.Combine(output, "update.json")), "http://127.0.0.1:1/update.json")
        Assert.Equal("1.0.1", info.VersionText)
        Assert.Equal(UpdateService.FileSha256(Path.Combine(output, "ContactLensFittingTool-Setup-1.0.1.msi")), info.Sha256)
    End Sub

    <Fact>
    Public Sub J17_LinksAndTheLogFolderAreHandedToTheSystem()
        Harness.Start()
        Dim opened = Path.Combine(Log.Folder, "stubs.log")
        If File.Exists(opened) Then File.Delete(opened)
        ' The address reaches the desktop's opener, or the system's refusal names it.
        Dim refused As New List(Of String)
        ' One answer is queued for each of the two hand-offs below, in case the system refuses
        ' both.
        For i = 1 To 2
            WhenOpen(Of MessageDialog)(Sub(d)
                                           refused.Add(Texts(d))
                                           Answer(d, "OK")
                                       End Sub)
        Next
        Using main = Shown()
            main.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().Last().DropDownItems.OfType(Of ToolStripMenuItem)().
                Single(Function(i) i.Text = "Association of Contact Lens Manufacturers").PerformClick()
            main.ShowSettings("about")
            Button(Find(Of SettingsPage)(main).Single(), "Open log folder").PerformClick()
            ' The hand-off to the system runs outside the test, so it is given a second to land.
            Pump(1000)
        End Using
        ' The opener's log and any refusal messages are joined, so the address counts as handed
        ' over whichever way it went.
        Dim handed = If(File.Exists(opened), File.ReadAllText(opened), "") & String.Join(" ", refused)
        Assert.Contains("https://www.aclm.org.uk/", handed)
        Assert.Contains(Log.Folder, handed)
        Log.Info("Links and logs")
        ' Log lines go to one file per day, named by date, in the Logs folder under
        ' XDG_CONFIG_HOME.
        Dim today = Path.Combine(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "ContactLensFittingTool", "Logs", Date.Now.ToString("yyyy-MM-dd") & ".log")
        Assert.Contains("Links and logs", File.ReadAllText(today))
    End Sub

End Class
