Public Module Program
    Public Property Settings As AppSettings

    Public Const ProductTitle As String = "Minerex Contact Lens Fitting Tool"
    Public Const Website As String = "https://www.minerex-software-solutions.com"

    ''' <summary>Main application logo from the embedded Resources/MinerexLogo.png.</summary>
    Private _logo As Image
    Public ReadOnly Property LogoImage As Image
        Get
            ' If the resource is missing this stays Nothing and the lookup is retried on each
            ' access.
            If _logo Is Nothing Then _logo = LoadImageResource("MinerexLogo.png")
            Return _logo
        End Get
    End Property

    ''' <summary>Main application logo drawn in light grey for the dark theme.</summary>
    Private _logoDark As Image
    Public ReadOnly Property LogoImageForDark As Image
        Get
            If _logoDark Is Nothing AndAlso LogoImage IsNot Nothing Then
                ' The recolouring works on a copy, so the light-theme logo stays unchanged.
                Dim bmp As New Bitmap(LogoImage)
                For y As Integer = 0 To bmp.Height - 1
                    For x As Integer = 0 To bmp.Width - 1
                        Dim p As Color = bmp.GetPixel(x, y)
                        If p.A = 0 Then Continue For
                        ' Only near-grey pixels, with a channel spread under 24, are recoloured.
                        ' Coloured pixels and alpha are kept.
                        Dim greyness As Integer = Math.Max(p.R, Math.Max(p.G, p.B)) - Math.Min(p.R, Math.Min(p.G, p.B))
                        If greyness < 24 Then
                            ' Dark pixels become light: R=0 gives level 255, or RGB 235,239,245.
                            ' R=255 gives level 170, or 150,154,160, so no channel drops below
                            ' zero.
                            Dim level As Integer = Math.Min(255, 255 - p.R \ 3)
                            bmp.SetPixel(x, y, Color.FromArgb(CInt(p.A), level - 20, level - 16, level - 10))
                        End If
                    Next
                Next
                _logoDark = bmp
            End If
            Return _logoDark
        End Get
    End Property
    Public Const AclmUrl As String = "https://www.aclm.org.uk/"

    Private _icon As Icon
    Public ReadOnly Property AppIcon As Icon
        Get
            If _icon Is Nothing Then
                Using stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("ContactLensFittingTool.ico")
                    If stream IsNot Nothing Then _icon = New Icon(stream)
                End Using
            End If
            Return _icon
        End Get
    End Property

    ''' <summary>Where the running program lives.</summary>
    Public ReadOnly Property AppFolder As String
        Get
            Return AppContext.BaseDirectory
        End Get
    End Property

    <STAThread>
    Public Sub Main()
        ' These two calls must come before the first window is created, the splash included.
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' Only exceptions on the UI thread's message loop arrive here.
        AddHandler Application.ThreadException,
            Sub(s, e) ShowError(e.Exception)

        SplashForm.ShowNow()

        ' A damaged file is set aside and defaults are used, so the program always starts.
        Try
            Settings = AppSettings.Load()
        Catch ex As Exception
            Log.Error("Settings file", ex)
            SettingsJson.SetAsideDamagedFile(AppSettings.SettingsFile, ex)
            Settings = New AppSettings()
        End Try
        ' The scheme and language must be set before the first MainForm is built.
        Theme.SetScheme(Settings.ColourScheme)
        Lang.SetLanguage(Settings.Language)
        Log.Info($"{ProductTitle} {UpdateService.CurrentVersionText} started")
        ' Run returns when the main window closes. The flag is cleared on each pass, so only
        ' RestartMainWindow opens it again.
        Do
            _restartMainWindow = False
            Application.Run(New MainForm())
        Loop While _restartMainWindow
    End Sub

    Private _restartMainWindow As Boolean
    ''' <summary>Close the main window and open it again; used when the colour scheme
    ''' or language changes and the window must redraw every control.</summary>
    Public Sub RestartMainWindow(ByVal main As Form, ByVal scheme As ColourScheme, ByVal language As AppLanguage)
        Theme.SetScheme(scheme)
        Lang.SetLanguage(language)
        ' The flag is set before Close so the loop in Main sees it once Run returns.
        _restartMainWindow = True
        main.Close()
    End Sub
    ''' <summary>Window state to restore when an update restart is deferred.</summary>
    Public Property ResumeState As FormWindowState?

    Public Function LoadImageResource(name As String) As Image
        Dim s = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(name)
        ' Image.FromStream needs its stream for the image's whole life, so the stream is not
        ' disposed here.
        Return If(s Is Nothing, Nothing, Image.FromStream(s))
    End Function

    Public Sub OpenUrl(ByVal target As String)
        Try
            ' UseShellExecute is needed so a link or document opens in its default handler.
            Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageDialog.Show(Lang.Tr("Could not open {0}", target) & Environment.NewLine & ex.Message,
                ProductTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>Show an unexpected failure calmly and in plain words; the technical
    ''' detail stays in the activity log.</summary>
    Public Sub ShowError(ByVal ex As Exception)
        Log.Error("Unhandled", ex)
        ' Only the message reaches the user; the full exception goes to the log first.
        MessageDialog.Show(
            Lang.Tr("Something went wrong:") & Environment.NewLine & Environment.NewLine & ex.Message,
            ProductTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>Save settings, but never let a save failure upset the user.</summary>
    Public Sub SaveSettingsQuietly()
        Try
            ' Settings is set in Main before any window runs.
            Settings.Save()
        Catch ex As Exception
            Log.Warn("Could not save settings: " & ex.Message)
        End Try
    End Sub

End Module
