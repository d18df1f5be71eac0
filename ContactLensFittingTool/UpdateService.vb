Imports System.IO
Imports System.Net.Http
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>The update worker of the standalone tool: reads the update.json manifest published
''' (after EACH NEW RELEASE of the program) next to the installer, measures the version that is
''' installed, downloads the newer installer into the user's temp folder and installs it silently.
''' Only the installer is ever downloaded; the user never picks or transfers a file.</summary>
Public NotInheritable Class UpdateService

    ''' <summary>Where the current manifest is. EVERY time a new version is released, that file
    ''' must be published there.</summary>
    Public Const DefaultUpdateUrl As String = "https://www.fitting-vendor.example/updates/clfittingtool/update.json"

    ''' <summary>The name of the manifest file.</summary>
    Public Const ManifestFileName As String = "update.json"

    Private Shared ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(30)}

    Private Sub New()
    End Sub

    ''' <summary>The file name of the installer of the given version.</summary>
    Public Shared Function InstallerFileName(v As Version) As String
        Return $"ContactLensFittingTool-Setup-{VersionText(v)}.msi"
    End Function

    Public Shared ReadOnly Property UpdateUrl As String
        Get
            Dim fromSettings As String = Program.Settings?.UpdateUrl
            If Not String.IsNullOrWhiteSpace(fromSettings) Then Return fromSettings.Trim()
            Return DefaultUpdateUrl
        End Get
    End Property

    ''' <summary>The version of the program that is running now.</summary>
    Public Shared ReadOnly Property CurrentVersion As Version
        Get
            Return Normalise(If(Assembly.GetEntryAssembly(), GetType(UpdateService).Assembly).GetName().Version)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentVersionText As String
        Get
            Return VersionText(CurrentVersion)
        End Get
    End Property

    ''' <summary>The version with all four of its parts and no negatives, so that "1.0" and
    ''' "1.0.0.0" compare as equals.</summary>
    Public Shared Function Normalise(v As Version) As Version
        If v Is Nothing Then Return New Version(0, 0, 0, 0)
        Return New Version(Math.Max(0, v.Major), Math.Max(0, v.Minor), Math.Max(0, v.Build), Math.Max(0, v.Revision))
    End Function

    ''' <summary>The version as text for screen and file names: the three meaningful parts and a
    ''' possible fourth only if there is one (so "1.2.3.0" shows as "1.2.3").</summary>
    Public Shared Function VersionText(v As Version) As String
        Dim n As Version = Normalise(v)
        Return If(n.Revision <> 0, n.ToString(), $"{n.Major}.{n.Minor}.{n.Build}")
    End Function

    ''' <summary>A version number that "1.2", "1.2.3" or "1.2.3.4", with or without the letter "v",
    ''' reads as, or Nothing if the text is no version number at all.</summary>
    Public Shared Function ParseVersion(text As String) As Version
        Dim v As Version = Nothing
        If Version.TryParse(If(text, "").Trim().TrimStart("v"c, "V"c), v) Then Return Normalise(v)
        Return Nothing
    End Function

    ''' <summary>What a tolerated, possibly incomplete manifest holds: a missing URL is taken from
    ''' the file name, a missing file name from the URL.</summary>
    Public Shared Function ParseManifest(json As String, manifestUrl As String) As UpdateInfo
        Using doc As JsonDocument = JsonDocument.Parse(json)
            Dim r As JsonElement = doc.RootElement
            Dim info As New UpdateInfo() With {
                .Version = ParseVersion(JStr(r, "version")),
                .Released = JStr(r, "released"),
                .FileName = JStr(r, "file"),
                .Sha256 = JStr(r, "sha256").Replace(" ", "").ToUpperInvariant(),
                .Notes = JStr(r, "notes")
            }
            Dim size As JsonElement
            If r.TryGetProperty("size", size) AndAlso size.ValueKind = JsonValueKind.Number Then info.Size = size.GetInt64()
            If info.Version Is Nothing Then Throw New InvalidDataException("update.json has no valid ""version""")

            Dim url As String = JStr(r, "url")
            If url <> "" Then
                info.DownloadUrl = url
            ElseIf info.FileName <> "" Then
                info.DownloadUrl = New Uri(New Uri(manifestUrl), Uri.EscapeDataString(info.FileName)).ToString()
            Else
                Throw New InvalidDataException("update.json has no ""file""")
            End If
            If info.FileName = "" Then info.FileName = Path.GetFileName(New Uri(info.DownloadUrl).LocalPath)
            Return info
        End Using
    End Function

    Private Shared Function JStr(e As JsonElement, name As String) As String
        Dim v As JsonElement
        If e.TryGetProperty(name, v) AndAlso v.ValueKind = JsonValueKind.String Then Return If(v.GetString(), "")
        Return ""
    End Function

    ''' <summary>Right for an update: in the user's temp folder, so that no administrator rights
    ''' may be needed even when the program itself stands in Program Files.</summary>
    Public Shared ReadOnly Property DownloadFolder As String
        Get
            Return Path.Combine(Path.GetTempPath(), "Contact Lens Fitting Tool update")
        End Get
    End Property

    ''' <summary>The installer must be the right size and, if the manifest gives a checksum,
    ''' match it; otherwise it is rejected.</summary>
    Private Shared Sub Verify(file As String, info As UpdateInfo)
        Dim size As Long = New FileInfo(file).Length
        If info.Size > 0 AndAlso size <> info.Size Then
            Throw New InvalidDataException(Lang.Tr("The downloaded file is the wrong size ({0:N0} bytes instead of {1:N0}). Please try again.", size, info.Size))
        End If
        If info.Sha256 <> "" AndAlso FileSha256(file) <> info.Sha256 Then
            Throw New InvalidDataException(Lang.Tr("The downloaded file does not match the published update (checksum differs). It has not been installed."))
        End If
    End Sub

    Public Shared Function FileSha256(file As String) As String
        Using stream As FileStream = System.IO.File.OpenRead(file)
            Return BitConverter.ToString(SHA256.Create().ComputeHash(stream)).Replace("-", "")
        End Using
    End Function

    ''' <summary>Starts the silent installation of the update: a small script is left to wait
    ''' until this very process has closed, so that the installer does not need to replace the
    ''' files of the running program.</summary>
    Public Shared Sub StartInstall(msiFile As String)
        Dim pid As Integer = Process.GetCurrentProcess().Id
        Dim programFile As String = If(Application.ExecutablePath, Path.Combine(AppContext.BaseDirectory, "ContactLensFittingTool.exe"))
        Dim logFile As String = Path.Combine(DownloadFolder, "install.log")
        Dim scriptFile As String = Path.Combine(DownloadFolder, "install-update.cmd")

        Dim script As New StringBuilder()
        script.AppendLine("@echo off")
        script.AppendLine("rem Minerex Contact Lens Fitting Tool update: wait for the program to close, install, start it again")
        script.AppendLine(":wait")
        script.AppendLine($"tasklist /FI ""PID eq {pid}"" 2>NUL | find ""{pid}"" >NUL")
        script.AppendLine("if not errorlevel 1 (")
        script.AppendLine("  ping -n 2 127.0.0.1 >NUL")
        script.AppendLine("  goto wait")
        script.AppendLine(")")
        script.AppendLine($"start """" /wait msiexec.exe /i ""{msiFile}"" /passive /norestart /l*v ""{logFile}""")
        script.AppendLine($"if exist ""{programFile}"" start """" ""{programFile}""")
        ' cmd reads a script in the OEM code page, so paths with letters such as "ë" reach it intact.
        File.WriteAllText(scriptFile, script.ToString(), Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage))
        Log.Info($"Installing update {msiFile} (script {scriptFile})")

        Process.Start(New ProcessStartInfo("cmd.exe", $"/c ""{scriptFile}""") With {
            .UseShellExecute = False, .CreateNoWindow = True, .WindowStyle = ProcessWindowStyle.Hidden,
            .WorkingDirectory = DownloadFolder})
    End Sub

    ''' <summary>Reads the manifest. A 20 second timeout and a GET that always lets past the
    ''' proxy cache, so that the check actually asks from the server.</summary>
    Public Shared Async Function ReadManifestAsync(Optional url As String = Nothing, Optional ct As Threading.CancellationToken = Nothing) As Task(Of UpdateInfo)
        url = If(url, UpdateUrl)
        Dim fetch As String = url & If(url.Contains("?"), "&", "?") & "t=" & DateTime.UtcNow.Ticks

        Dim json As String
        Using linked As Threading.CancellationTokenSource = Threading.CancellationTokenSource.CreateLinkedTokenSource(ct)
            linked.CancelAfter(TimeSpan.FromSeconds(20))
            Using response As HttpResponseMessage = Await Http.GetAsync(fetch, linked.Token)
                json = Await response.EnsureSuccessStatusCode().Content.ReadAsStringAsync()
            End Using
        End Using
        Return ParseManifest(json, url)
    End Function

    ''' <summary>Checks for an update: reads the manifest and answers whether the server holds a
    ''' newer version than this one. The caller measures the version of the program that is running
    ''' (must not be measured once and saved, or a just performed update would leave the user
    ''' answering forever the same window on every start).</summary>
    Public Shared Async Function CheckAsync(Optional ct As Threading.CancellationToken = Nothing) As Task(Of UpdateInfo)
        Dim info As UpdateInfo = Await ReadManifestAsync(Nothing, ct)
        Log.Info($"Update check: server has {info.VersionText}, this is {CurrentVersionText}")
        Return If(info.Version > CurrentVersion, info, Nothing)
    End Function

    ''' <summary>Downloads the installer into the temp folder (size and checksum verified); the
    ''' other files of an old temp folder are left alone. Reports the percentage, if possible.</summary>
    Public Shared Async Function DownloadAsync(info As UpdateInfo, progress As IProgress(Of Integer), ct As Threading.CancellationToken) As Task(Of String)
        Directory.CreateDirectory(DownloadFolder)

        Dim final As String = Path.Combine(DownloadFolder, Path.GetFileName(info.FileName))
        Dim tempFile As String = final & ".part"

        Using response As HttpResponseMessage = Await Http.GetAsync(info.DownloadUrl, HttpCompletionOption.ResponseHeadersRead, ct)
            response.EnsureSuccessStatusCode()
            Dim total As Long = If(response.Content.Headers.ContentLength, info.Size)

            Using source As Stream = Await response.Content.ReadAsStreamAsync(),
                  target As FileStream = File.Create(tempFile)
                Dim buffer(81919) As Byte
                Dim done As Long = 0
                Dim last As Integer = -1
                Do
                    Dim count As Integer = Await source.ReadAsync(buffer, 0, buffer.Length, ct)
                    If count = 0 Then Exit Do
                    Await target.WriteAsync(buffer, 0, count, ct)
                    done += count
                    If total <= 0 Then Continue Do
                    Dim percent As Integer = CInt(Math.Min(100, done * 100 \ total))
                    If percent = last Then Continue Do
                    last = percent
                    If progress IsNot Nothing Then progress.Report(percent)
                Loop
            End Using
        End Using

        ' Vetted before it receives the final name: the true file is never, even for a moment,
        ' a damaged installer.
        Verify(tempFile, info)
        If File.Exists(final) Then File.Delete(final)
        File.Move(tempFile, final)
        Return final
    End Function

End Class
