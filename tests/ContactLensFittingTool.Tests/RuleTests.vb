Imports System.Reflection

''' <summary>The rules the jobs rest on: the fitting and over-refraction sums, the value boxes,
''' the settings files, the translations, the updater and the admin password.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Builds an eye with only the fields these sums read; rotation defaults to zero, so the lens
    ''' is taken as sitting straight.
    ''' </summary>
    Private Shared Function Eye(sphere As Decimal, cylinder As Decimal, axis As Integer, k1 As Decimal, k2 As Decimal,
                                Optional rotation As Integer = 0) As EyeInput
        Return New EyeInput With {.Sphere = sphere, .Cylinder = cylinder, .Axis = axis, .K1 = k1, .K2 = k2, .Rotation = rotation}
    End Function

    <Theory>
    <InlineData(7.8, 7.55, 7.8, 9.6, -4.0)>    ' 1.43 D of corneal astigmatism: on the flattest K
    <InlineData(7.8, 7.5, 7.7, 9.5, -4.5)>     ' 1.73 D: 0.10 mm steeper and 0.50 D more minus
    <InlineData(8.0, 7.4, 7.8, 9.6, -5.0)>     ' 3.42 D: 0.20 mm steeper and 1.00 D more minus
    Public Sub RigidLensFollowsTheCornealAstigmatismBands(k1 As Decimal, k2 As Decimal, bozr As Double, diameter As Double, power As Double)
        ' All three rows share a -4 / -0.5 refraction at 12 mm, so the differences in fit and
        ' power come only from the keratometry.
        Dim r = Fitting.Calculate(Eye(-4, -0.5, 180, k1, k2), 12)
        Assert.Equal(bozr, r.RgpBozr)
        Assert.Equal(diameter, r.RgpDiameter)
        Assert.Equal(power, r.RgpPower)
    End Sub

    <Theory>
    <InlineData(7.4, 7.4, 8.2, 14.0)>
    <InlineData(8.1, 8.1, 8.5, 15.0)>
    <InlineData(8.5, 8.4, 8.8, 15.5)>
    <InlineData(8.6, 8.6, 9.1, 16.0)>
    Public Sub SoftLensFollowsTheMeanK(k1 As Decimal, k2 As Decimal, bozr As Double, diameter As Double)
        ' A plano eye isolates the fit: mean K 7.4 gives 8.2 / 14.0 and mean K 8.45 gives 8.8 /
        ' 15.5.
        Dim r = Fitting.Calculate(Eye(0, 0, 180, k1, k2), 12)
        Assert.Equal(bozr, r.SoftBozr)
        Assert.Equal(diameter, r.SoftDiameter)
    End Sub

    <Fact>
    Public Sub PowersGoToTheEyeAndRoundToQuartersWithTheToricSuggestionsStrict()
        ' Vertex step: -5 / (1 - 0.012 × -5) = -5 / 1.06 ≈ -4.72 and +5 / (1 - 0.06) ≈ 5.32.
        Assert.Equal(-4.72, Math.Round(Fitting.OcularPlane(-5, 12), 2))
        Assert.Equal(5.32, Math.Round(Fitting.OcularPlane(5, 12), 2))
        ' Both values lie halfway between quarters; -4.125 goes to -4.00 (16 quarters) and -4.375
        ' to -4.50 (18 quarters), so ties land on an even number of quarters.
        Assert.Equal(-4.0, Fitting.RoundToQuarter(-4.125))
        Assert.Equal(-4.5, Fitting.RoundToQuarter(-4.375))
        ' A cylinder of exactly -2 is enough for a soft toric but not an RGP toric; the lines
        ' below show -1 is too little for soft and -2.25 is enough for RGP.
        Dim atLimit = Fitting.Calculate(Eye(-1, -2, 90, 7.5D, 7.5D), 12)
        Assert.False(atLimit.SuggestToricRgp)
        Assert.True(atLimit.SuggestToricSoft)
        Assert.False(Fitting.Calculate(Eye(-1, -1, 90, 7.5D, 7.5D), 12).SuggestToricSoft)
        Assert.True(Fitting.Calculate(Eye(-1, -2.25D, 90, 7.5D, 7.5D), 12).SuggestToricRgp)
    End Sub

    <Theory>
    <InlineData(10, -45, 145)>
    <InlineData(180, 0, 180)>
    <InlineData(170, 20, 10)>
    <InlineData(5, -5, 180)>
    Public Sub CompensatedAxisStaysWithinOneTo180(axis As Integer, rotation As Integer, expected As Integer)
        ' The result is the axis plus the rotation, wrapped into 1 to 180: 10 - 45 = -35 gives
        ' 145, 170 + 20 = 190 gives 10, and 5 - 5 = 0 gives 180.
        Assert.Equal(expected, Fitting.CompensatedAxis(axis, rotation))
    End Sub

    <Fact>
    Public Sub CrossedCylindersAddAsPowerVectors()
        Dim sum = OverRefraction.Add(New SphCyl(0, -1, 180), New SphCyl(0, -1, 90))
        ' Equal minus cylinders at right angles sum to a pure sphere, so -1 × 180 plus -1 × 90 is
        ' -1.00 DS.
        Assert.Equal("-1.00 DS", OverRefraction.Text(sum))
        ' Worked: the worn -2 / -1.5 × 100 turned 10° sits at 90 on the eye; adding +0.5 / -0.5 ×
        ' 90 there gives -1.5 / -2 × 90, and adding back the 10° gives the lens to order at × 100.
        Dim r = OverRefraction.Resolve(Eye(-2, -1.5D, 100, 7.5D, 7.5D, 10), Eye(0.5D, -0.5D, 90, 7.5D, 7.5D), 12)
        Assert.Equal(90, r.AxisOnEye)
        Assert.Equal("-1.50 / -2.00 × 100", OverRefraction.Text(r.NewLens))
        Assert.Equal("Pl DS", OverRefraction.Text(OverRefraction.Resolve(Eye(0, 0, 180, 7.5D, 7.5D), Eye(0, 0, 180, 7.5D, 7.5D), 12).NewLens))
    End Sub

    <Fact>
    Public Sub ValueBoxesKeepToTheirLimitsWrapAndGrid()
        Using box As New StepValue With {.Minimum = -10, .Maximum = 0, .Increment = 0.25D}
            ' Values outside the range are clamped, so 3 becomes the maximum 0.
            box.Value = 3
            Assert.Equal(0D, box.Value)
            ' -0.9 lies between grid steps; stepping up moves it to the next quarter above, -0.75.
            box.Value = 1.1D - 2
            box.StepBy(1)
            Assert.Equal(-0.75D, box.Value)
            ' SetQuietly places -1.1 off the grid, and stepping down goes to the quarter below,
            ' -1.25.
            box.SetQuietly(-1.1D)
            box.StepBy(-1)
            Assert.Equal(-1.25D, box.Value)
            ' Neither -1.13 nor text that is not a number changes the value; it stays -1.25.
            TypeValue(box, "-1.13")
            Assert.Equal(-1.25D, box.Value)
            TypeValue(box, "abc")
            Assert.Equal(-1.25D, box.Value)
        End Using
        Using axis As New StepValue With {.Minimum = 1, .Maximum = 180, .Increment = 5, .Wrap = True}
            ' With Wrap on, 185 comes round to 5 and 0 to 180, and one 5° step up from 180 wraps
            ' to 5.
            axis.Value = 185
            Assert.Equal(5D, axis.Value)
            axis.Value = 0
            Assert.Equal(180D, axis.Value)
            axis.StepBy(1)
            Assert.Equal(5D, axis.Value)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsFileRoundTripsAndFallsBackOnMissingOrBadValues()
        Harness.Start()
        Dim s As New AppSettings With {.ColourScheme = ColourScheme.Blue, .Language = AppLanguage.German,
            .RememberValues = True, .UpdateCheckAtStart = False, .WindowBounds = New Rectangle(-10, 20, 800, 600), .UpdateUrl = "http://127.0.0.1:1/u.json?a=b"}
        s.Eyes(1).Axis = 35
        s.OrOver(0).Cylinder = -0.75D
        s.Save()
        Dim back = AppSettings.Load()
        Assert.Equal({"Blue", "German", "True", "False", "{X=-10,Y=20,Width=800,Height=600}", "http://127.0.0.1:1/u.json?a=b", "35", "-0.75"},
                     {back.ColourScheme.ToString(), back.Language.ToString(), back.RememberValues.ToString(), back.UpdateCheckAtStart.ToString(),
                      back.WindowBounds.ToString(), back.UpdateUrl, back.Eyes(1).Axis.ToString(), back.OrOver(0).Cylinder.ToString(Globalization.CultureInfo.InvariantCulture)})
        ' Each bad line falls back to its default on its own: an unknown scheme to Light, an
        ' unknown language to English, an unreadable sphere to 0, and bounds with zero width to
        ' empty.
        File.WriteAllText(AppSettings.SettingsFile, "colour_scheme=purple" & vbLf & "re_sph=abc" & vbLf & "window_bounds=1,2,0,5" & vbLf & "language=xx")
        Dim fallback = AppSettings.Load()
        Assert.Equal(ColourScheme.Light, fallback.ColourScheme)
        Assert.Equal(AppLanguage.English, fallback.Language)
        Assert.Equal(0D, fallback.Eyes(0).Sphere)
        Assert.Equal(7.5D, fallback.Eyes(0).K1)
        Assert.True(fallback.WindowBounds.IsEmpty)
        ' Keys missing from the file take their defaults: remember_values off and the check at
        ' start on.
        Assert.False(fallback.RememberValues)
        Assert.True(fallback.UpdateCheckAtStart)
        ' Bounds with a non-integer part are refused as a whole rather than truncated.
        File.WriteAllText(AppSettings.SettingsFile, "window_bounds=1.5,2,300,400")
        Assert.True(AppSettings.Load().WindowBounds.IsEmpty)
    End Sub

    <Fact>
    Public Sub JsonSettingsRoundTripAndSkipABadValue()
        Dim s As New AppSettings With {.ViewOnTop = True, .Dp = 3, .CustomLens1Power = -2.5F, .MainWindowBounds = New Rectangle(1, 2, 3, 4), .DefaultOct = OctDefaultEye.OS}
        Dim back = SettingsJson.Read(Of AppSettings)(SettingsJson.Write(s))
        Assert.True(back.ViewOnTop)
        Assert.Equal(3, back.Dp)
        Assert.Equal(-2.5F, back.CustomLens1Power)
        Assert.Equal(New Rectangle(1, 2, 3, 4), back.MainWindowBounds)
        Assert.Equal(OctDefaultEye.OS, back.DefaultOct)
        ' A value of the wrong type is skipped while the rest still loads, and a comment and a
        ' trailing comma do not stop the read.
        Dim bad = SettingsJson.Read(Of AppSettings)("{""Dp"": ""many"", ""ViewOnTop"": true, /* hand edited */ }")
        Assert.Equal(0, bad.Dp)
        Assert.True(bad.ViewOnTop)
    End Sub

    <Fact>
    Public Sub DamagedAdminFileIsSetAsideAndTheBuiltInPasswordApplies()
        Harness.Start()
        File.WriteAllText(AdminSettings.AdminFile, "{ not json")
        ' The cached instance is cleared through reflection, so Current reloads from the damaged
        ' file.
        GetType(AdminSettings).GetField("_current", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        Assert.False(AdminSettings.Current.HasOwnPassword)
        Assert.False(File.Exists(AdminSettings.AdminFile))
        ' The damaged file is renamed with a .bak ending instead of being deleted, and the
        ' built-in password then applies.
        Assert.Single(Directory.GetFiles(AppSettings.SettingsFolder, "Admin.json.*.bak"))
        Assert.False(AdminSettings.Current.CheckPassword(""))
        Assert.False(AdminSettings.Current.CheckPassword("not the password"))
    End Sub

    <Fact>
    Public Sub WrongAdminPasswordThreeTimesKeepsTheWindowsLocked()
        Harness.Start()
        Dim asked = 0
        Dim typeWrong As Action(Of PublishUpdateDialog.PasswordForm) = Nothing
        typeWrong = Sub(d)
                        asked += 1
                        Find(Of TextField)(d).Single().Text = "not the password"
                        ' The handler queues itself again for a different PasswordForm, so it
                        ' answers the second and third prompts; the filter keeps it from firing on
                        ' the form still open.
                        If asked < 3 Then WhenOpen(typeWrong, Function(f) Not ReferenceEquals(f, d))
                        Answer(d, "OK")
                    End Sub
        WhenOpen(typeWrong)
        ' Three wrong entries make AskAdminPassword give up and return False.
        Assert.False(PublishUpdateDialog.AskAdminPassword(Nothing, "Publish update"))
        Assert.Equal(3, asked)
    End Sub

    <Fact>
    Public Sub TranslationsFallBackToEnglish()
        Harness.Start()
        Assert.Equal(AppLanguage.German, Lang.LanguageFromCode("DE"))
        Assert.Equal(AppLanguage.English, Lang.LanguageFromCode("xx"))
        Dim table = Path.Combine(AppContext.BaseDirectory, "Lang", "Strings-it.json")
        Dim original = File.ReadAllText(table)
        Try
            ' The test table gives "Version {0}" an index with no argument and "Close" an empty
            ' text; both fall back to the English text.
            File.WriteAllText(table, "{""Version {0}"": ""Versione {1}"", ""Close"": """"}")
            Lang.SetLanguage(AppLanguage.Italian)
            Assert.Equal("Version 2", Lang.Tr("Version {0}", 2))
            Assert.Equal("Close", Lang.Tr("Close"))
            Assert.Equal("Not translated", Lang.Tr("Not translated"))
        Finally
            File.WriteAllText(table, original)
            Lang.SetLanguage(AppLanguage.English)
        End Try
        Lang.SetLanguage(AppLanguage.Spanish)
        ' Two takes the "many" form, and Spanish Close is swapped in so that the translation is
        ' seen inside the formatted result.
        Assert.Equal("2 ... Cerrar", Lang.Plural(2, "{0} ... one", "{0} ... many").Replace("many", Lang.Tr("Close")))
        Lang.SetLanguage(AppLanguage.English)
    End Sub

    <Fact>
    Public Sub VersionsAndManifestsAreReadAsTheUpdaterNeeds()
        ' Spaces and a leading "v" are dropped, and the missing parts become zeros; text that is
        ' not a version gives Nothing.
        Assert.Equal(New Version(1, 2, 0, 0), UpdateService.ParseVersion(" v1.2 "))
        Assert.Null(UpdateService.ParseVersion("abc"))
        ' VersionText drops a fourth part of zero but keeps one that is not zero.
        Assert.Equal("1.2.3", UpdateService.VersionText(New Version(1, 2, 3, 0)))
        Assert.Equal("1.2.3.4", UpdateService.VersionText(New Version(1, 2, 3, 4)))
        Dim info = UpdateService.ParseManifest("{""version"":""2.0.1"",""file"":""Setup-2.msi"",""sha256"":""ab cd""}", "http://127.0.0.1:1/updates/update.json")
        ' The file name is resolved against the folder of the manifest's address, and the hash is
        ' stripped of spaces and upper-cased.
        Assert.Equal("http://127.0.0.1:1/updates/Setup-2.msi", info.DownloadUrl)
        Assert.Equal("ABCD", info.Sha256)
        ' A manifest without a version or without a file is rejected as invalid data.
        Assert.Throws(Of InvalidDataException)(Function() UpdateService.ParseManifest("{""file"":""a.msi""}", "http://127.0.0.1:1/u.json"))
        Assert.Throws(Of InvalidDataException)(Function() UpdateService.ParseManifest("{""version"":""2.0""}", "http://127.0.0.1:1/u.json"))
    End Sub

    <Fact>
    Public Sub AnInstallerThatDiffersFromTheManifestIsRefused()
        Harness.Start()
        Dim folder = Release("9.0.1")
        Dim manifest = File.ReadAllText(Path.Combine(folder, "update.json"))
        ' The installer is rewritten after its manifest was made, so its SHA-256 no longer
        ' matches.
        File.WriteAllText(Path.Combine(folder, "ContactLensFittingTool-Setup-9.0.1.msi"), "installer 9.0.X")
        Dim url As String = Nothing
        Using server = Serve(folder, url)
            Using dialog As New UpdateDialog(UpdateService.ParseManifest(manifest, url))
                dialog.Show()
                ' InstallAsync is started directly and its task waited on for up to 20 s, then
                ' pumped a little more so that the status label is updated.
                Dim install = CType(CallPrivate(dialog, "InstallAsync"), Threading.Tasks.Task)
                Pump(20000, Function() install.IsCompleted)
                Pump(300)
                Dim status = CType(PrivateField(dialog, "lblStatus"), Label).Text
                Assert.Contains("The update could not be downloaded:", status)
                Assert.Contains("checksum differs", status)
            End Using
            ' The refused download is not left in the download folder.
            Assert.False(File.Exists(Path.Combine(UpdateService.DownloadFolder, "ContactLensFittingTool-Setup-9.0.1.msi")))
        End Using
    End Sub

    <Fact>
    Public Sub CheckForUpdatesSaysLatestOrCouldNotCheck()
        Harness.Start()
        Dim url As String = Nothing
        ' The server is not in a Using block: it is disposed after the first pass, so the second
        ' pass finds nothing to reach.
        Dim server = Serve(Release("1.0.0"), url)
        Program.Settings.UpdateUrl = url
        Dim shown As New List(Of String)
        For Each stopped In {False, True}
            WhenOpen(Of UpdateDialog)(Sub(d)
                                          shown.Add(Texts(d))
                                          d.Close()
                                      End Sub, Function(d) Texts(d).Contains("latest") OrElse Texts(d).Contains("Could not"))
            Using dialog As New UpdateDialog()
                dialog.ShowDialog()
            End Using
            server.Dispose()
        Next
        ' With the server running and serving 1.0.0, the dialog reports the current version as
        ' latest; once it is stopped, the same dialog reports the failed check.
        Assert.Contains("You have the latest version (1.0.0).", shown(0))
        Assert.Contains("Could not check for updates:", shown(1))
    End Sub

    <Fact>
    Public Sub SkippedVersionIsStoredAndNotOfferedAtStart()
        Dim url As String = Nothing
        Using server = Serve(Release("9.0.0"), url)
            Harness.Start("update_url=" & url & vbLf)
            ' Skip this version stores 9.0.0 in the settings file.
            WhenOpen(Of UpdateDialog)(Sub(d) Answer(d, "Skip this version"))
            Using main As New MainForm()
                main.Show()
                main.CheckForUpdates(Finish(UpdateService.ReadManifestAsync(url)))
            End Using
            Assert.Equal("9.0.0", AppSettings.Load().UpdateSkipVersion)
            Program.Settings.UpdateCheckAtStart = True
            Dim opened = False
            WhenOpen(Of UpdateDialog)(Sub(d)
                                          opened = True
                                          Answer(d, "Later")
                                      End Sub)
            Using main As New MainForm()
                main.Show()
                Dim chip = Find(Of TopBar)(main).Single()
                ' The chip still announces 9.0.0, but the extra 2.5 s gives the dialog time to
                ' open, which it must not do for a skipped version.
                Pump(3000, Function() Texts(chip).Contains("Update 9.0.0 available"))
                Pump(2500)
                Assert.Contains("Update 9.0.0 available", Texts(chip))
                Assert.False(opened)
            End Using
        End Using
    End Sub

End Class
