''' <summary>One test for each job the program offers (J1-J17), through its own classes.</summary>
Public Class JobTests

    <Fact>
    Public Sub J01_StartShowsSplashThenMainWindowFromTheSettingsFile()
        Harness.Start("re_sph=-2.5" & vbLf & "remember_values=1" & vbLf)
        SplashForm.ShowNow()
        Dim splash = Application.OpenForms.OfType(Of SplashForm)().Single()
        Using main As New MainForm()
            SplashForm.Finish(main)
            Pump(1500)
            Assert.False(splash.IsDisposed)
            Pump(3000, Function() splash.IsDisposed)
            Assert.True(splash.IsDisposed)
            Assert.Single(Find(Of MenuStrip)(main))
            Assert.Single(Find(Of NavRail)(main))
            Dim top = Find(Of TopBar)(main).Single()
            Assert.Contains("-2.50", CStr(PrivateField(top, "_heading")))
            Assert.Contains("Vertex distance 12 mm", CStr(PrivateField(top, "_subheading")))
            Assert.NotNull(Find(Of SchemePicker)(top).SingleOrDefault())
            Assert.Contains("Version 1.0.0", Texts(top))
            Assert.Equal(-2.5D, Find(Of FittingPage)(main).Single().Input(0).Sphere)
        End Using
    End Sub

End Class
