Imports System.Globalization

''' <summary>
''' The settings that belong to the user, not to any one eye or page: how the
''' window looks, which language it speaks, what was typed, and so on. They live
''' in the user's profile (%APPDATA%\ContactLensFittingTool) so each user has
''' their own settings and no user disturbs another. A missing file or a value
''' that cannot be read is ordinary: those settings simply take their default values.
''' </summary>
Public Class AppSettings

    ''' <summary>Which colour scheme the window is drawn in</summary>
    Public Property ColourScheme As ColourScheme = ColourScheme.Light

    ''' <summary>The language every word of the window is drawn in</summary>
    Public Property Language As AppLanguage = AppLanguage.English

    ''' <summary>True where the menu bar is collapsed</summary>
    Public Property NavCollapsed As Boolean

    ''' <summary>True where the program should remember what was typed in</summary>
    Public Property RememberValues As Boolean = True

    ''' <summary>
    ''' The order is RE then LE, the same order as Eyes, OrLens and OrOver. These keys name
    ''' lines in the settings file, so changing them drops saved values.
    ''' </summary>
    Private Shared ReadOnly EyeKeys As String() = {"re", "le"}

    ''' <summary>What was typed for each eye, in the order
    ''' <see cref="Eye.RE"/> then <see cref="Eye.LE"/></summary>
    Public ReadOnly Property Eyes As EyeInput() = {New EyeInput, New EyeInput}

    ''' <summary>What was typed for the vertex distance, in millimetres</summary>
    Public Property VertexDistance As Decimal = 12

    ''' <summary>The over refraction section's lens and over refraction for each
    ''' eye, in the order of <see cref="Eye.RE"/> then <see cref="Eye.LE"/></summary>
    Public ReadOnly Property OrLens As EyeInput() = {New EyeInput, New EyeInput}
    Public ReadOnly Property OrOver As EyeInput() = {New EyeInput, New EyeInput}

    ''' <summary>What was typed for the over refraction's vertex distance, kept
    ''' apart from the other section's</summary>
    Public Property OrVertexDistance As Decimal = 12

    ''' <summary>The window's bounds the last time the program was shut, so it
    ''' opens just where it was seen before. An empty rectangle means there is
    ''' nothing to restore</summary>
    Public Property WindowBounds As Rectangle = Rectangle.Empty

    ''' <summary>True where the window was maximised when the program was shut</summary>
    Public Property WindowMaximised As Boolean

    ''' <summary>True where the program should look for a newer version by
    ''' itself when it starts up</summary>
    Public Property UpdateCheckAtStart As Boolean = True

    ''' <summary>The version which was last dismissed</summary>
    Public Property UpdateSkipVersion As String = ""

    ''' <summary>The address the program looks for version information at</summary>
    Public Property UpdateUrl As String = ""

    ''' <summary>The solution folder last published from</summary>
    Public Property PublishSolutionFolder As String = ""

    ''' <summary>The folder last published to</summary>
    Public Property PublishOutputFolder As String = ""

    Public Shared ReadOnly Property SettingsFolder As String
        Get
            Dim folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ContactLensFittingTool")
            ' The folder is created on every read, so callers can write into it straight away.
            IO.Directory.CreateDirectory(folder)
            Return folder
        End Get
    End Property

    Public Shared ReadOnly Property SettingsFile As String
        Get
            Return IO.Path.Combine(SettingsFolder, "ContactLensFittingTool.settings")
        End Get
    End Property

    Public Shared Function Load() As AppSettings
        Dim settings As New AppSettings
        ' With no file, every value keeps the default set on the class.
        If Not IO.File.Exists(SettingsFile) Then Return settings

        Dim map = ReadKeyValues(SettingsFile)
        ' A missing or unknown scheme becomes Light. Save writes the enum name in lower case,
        ' so the names must keep matching these cases.
        Select Case Text(map, "colour_scheme").ToLowerInvariant()
            Case "dark" : settings.ColourScheme = ColourScheme.Dark
            Case "blue" : settings.ColourScheme = ColourScheme.Blue
            Case Else : settings.ColourScheme = ColourScheme.Light
        End Select
        settings.Language = Lang.LanguageFromCode(Text(map, "language"))
        ' Only "1" counts as true, so a missing key reads as false.
        settings.NavCollapsed = Text(map, "nav_collapsed") = "1"
        ' A file without this key turns it off, although a new AppSettings has it on.
        settings.RememberValues = Text(map, "remember_values") = "1"
        For i = 0 To 1
            Dim p = EyeKeys(i)
            With settings.Eyes(i)
                .Sphere = Dec(map, p & "_sph", 0D)
                .Cylinder = Dec(map, p & "_cyl", 0D)
                ' The axis is read as a decimal and CInt rounds it to a whole number, with a
                ' half going to the even number.
                .Axis = CInt(Dec(map, p & "_axis", 180D))
                .K1 = Dec(map, p & "_k1", 7.5D)
                .K2 = Dec(map, p & "_k2", 7.5D)
                .Rotation = CInt(Dec(map, p & "_rotation", 0D))
            End With
        Next
        settings.VertexDistance = Dec(map, "vertex_distance", 12D)
        For i = 0 To 1
            Dim p = "or_" & EyeKeys(i)
            With settings.OrLens(i)
                .Sphere = Dec(map, p & "_lens_sph", 0D)
                .Cylinder = Dec(map, p & "_lens_cyl", 0D)
                .Axis = CInt(Dec(map, p & "_lens_axis", 180D))
                .Rotation = CInt(Dec(map, p & "_lens_rotation", 0D))
            End With
            With settings.OrOver(i)
                .Sphere = Dec(map, p & "_over_sph", 0D)
                .Cylinder = Dec(map, p & "_over_cyl", 0D)
                .Axis = CInt(Dec(map, p & "_over_axis", 180D))
            End With
        Next
        settings.OrVertexDistance = Dec(map, "or_vertex_distance", 12D)
        settings.WindowBounds = ParseRect(Text(map, "window_bounds"))
        settings.WindowMaximised = Text(map, "window_maximised") = "1"
        ' Only "0" turns this off, so a missing or blank key leaves the check on.
        settings.UpdateCheckAtStart = Text(map, "update_check_at_start") <> "0"
        settings.UpdateSkipVersion = Text(map, "update_skip_version")
        settings.UpdateUrl = Text(map, "update_url")
        settings.PublishSolutionFolder = Text(map, "publish_solution_folder")
        settings.PublishOutputFolder = Text(map, "publish_output_folder")
        Return settings
    End Function

    Public Sub Save()
        Dim c = CultureInfo.InvariantCulture
        ' This line begins with "#", so ReadKeyValues skips it.
        Dim lines As New List(Of String) From {"# Contact Lens Fitting Tool settings for this user"}
        lines.Add("colour_scheme=" & ColourScheme.ToString().ToLowerInvariant())
        lines.Add("language=" & Lang.LanguageCode(Language))
        lines.Add("nav_collapsed=" & If(NavCollapsed, "1", "0"))
        lines.Add("remember_values=" & If(RememberValues, "1", "0"))
        For i = 0 To 1
            Dim p = EyeKeys(i)
            With Eyes(i)
                lines.Add($"{p}_sph={.Sphere.ToString(c)}")
                lines.Add($"{p}_cyl={.Cylinder.ToString(c)}")
                lines.Add($"{p}_axis={.Axis.ToString(c)}")
                lines.Add($"{p}_k1={.K1.ToString(c)}")
                lines.Add($"{p}_k2={.K2.ToString(c)}")
                lines.Add($"{p}_rotation={.Rotation.ToString(c)}")
            End With
        Next
        ' The order of the lines does not matter when reading, because every value is looked
        ' up by its key.
        lines.AddRange({"vertex_distance=" & VertexDistance.ToString(c),
                        "or_vertex_distance=" & OrVertexDistance.ToString(c),
                        "window_bounds=" & If(WindowBounds.IsEmpty, "", String.Join(",", WindowBounds.X, WindowBounds.Y, WindowBounds.Width, WindowBounds.Height)),
                        "window_maximised=" & If(WindowMaximised, "1", "0"),
                        "update_check_at_start=" & If(UpdateCheckAtStart, "1", "0"),
                        "update_skip_version=" & UpdateSkipVersion,
                        "update_url=" & UpdateUrl,
                        "publish_solution_folder=" & PublishSolutionFolder,
                        "publish_output_folder=" & PublishOutputFolder})
        For i = 0 To 1
            Dim p = "or_" & EyeKeys(i)
            With OrLens(i)
                lines.Add($"{p}_lens_sph={.Sphere.ToString(c)}")
                lines.Add($"{p}_lens_cyl={.Cylinder.ToString(c)}")
                lines.Add($"{p}_lens_axis={.Axis.ToString(c)}")
                lines.Add($"{p}_lens_rotation={.Rotation.ToString(c)}")
            End With
            With OrOver(i)
                lines.Add($"{p}_over_sph={.Sphere.ToString(c)}")
                lines.Add($"{p}_over_cyl={.Cylinder.ToString(c)}")
                lines.Add($"{p}_over_axis={.Axis.ToString(c)}")
            End With
        Next
        ' The file is written as "key=value" lines that ReadKeyValues reads back.
        SettingsJson.WriteFileSafely(SettingsFile, String.Join(Environment.NewLine, lines) & Environment.NewLine)
    End Sub

    Private Shared Function ReadKeyValues(path As String) As Dictionary(Of String, String)
        ' Keys are matched without regard to case.
        Dim map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line In IO.File.ReadAllLines(path)
            ' Only a "#" in the first column marks a comment line.
            If line.StartsWith("#") Then Continue For
            Dim equals = line.IndexOf("="c)
            ' A line with no "=", or one that starts with "=", is ignored. The value is
            ' everything after the first "=", and it may hold further "=" signs. Where a key
            ' appears twice, the later line wins. Keys and values are trimmed.
            If equals > 0 Then map(line.Substring(0, equals).Trim()) = line.Substring(equals + 1).Trim()
        Next
        Return map
    End Function

    Private Shared Function Text(map As Dictionary(Of String, String), key As String) As String
        Dim value As String = Nothing
        ' A missing key gives "", never Nothing, so callers can compare the result directly.
        Return If(map.TryGetValue(key, value), value, "")
    End Function

    Private Shared Function Dec(map As Dictionary(Of String, String), key As String, fallback As Decimal) As Decimal
        Dim value As Decimal
        ' Invariant culture means "." is always the decimal point, and Float allows a sign and
        ' an exponent. A missing or unreadable value gives the fallback.
        Return If(Decimal.TryParse(Text(map, key), NumberStyles.Float, CultureInfo.InvariantCulture, value),
                  value, fallback)
    End Function

    ''' <summary>The window's bounds (Left, Top, Width and Height) saved as four
    ''' comma-separated numbers, an empty rectangle where there is nothing
    ''' valid to restore</summary>
    Private Shared Function ParseRect(value As String) As Rectangle
        Dim parts = value.Split(","c)
        ' An empty value splits into one part, so it gives Empty.
        If parts.Length <> 4 Then Return Rectangle.Empty
        Dim numbers(3) As Integer
        For i = 0 To 3
            ' Only whole numbers are accepted, so a value such as "1.5" gives Empty.
            If Not Integer.TryParse(parts(i).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, numbers(i)) Then Return Rectangle.Empty
        Next
        ' A zero or negative size gives Empty. A negative position is kept, since a window can
        ' sit to the left of or above the main screen.
        If numbers(2) <= 0 OrElse numbers(3) <= 0 Then Return Rectangle.Empty
        Return New Rectangle(numbers(0), numbers(1), numbers(2), numbers(3))
    End Function

End Class
