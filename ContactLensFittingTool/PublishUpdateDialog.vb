' Collects the settings for a release, builds a self-contained copy of the program and its
' installer with the dotnet command-line tool, and writes the installer and a JSON manifest into
' an output folder for uploading. The dialog opens only after an administrator password prompt
' succeeds. It then loads the saved folders and the project's version, and reads the manifest
' already on the server to learn which version is there. Build and publish runs CheckBeforePublish
' and StoreValues, then each build step in turn, and hands the .msi it finds to WriteRelease; the
' existing-installer button goes straight from the checks to WriteRelease. The _busy flag, set
' through SetBusy, stops either publish path and Close from starting while a build runs, and
' AppendLog gathers command output and progress in the log box.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>The administrator's one-button publish of a new release: builds
''' the installer (and the folder it comes from) and writes update.json next
''' to it, ready to upload to the update server.</summary>
Public Class PublishUpdateDialog
    Inherits DialogBase

    ''' <summary>
    ''' Opens the dialog only after AskAdminPassword succeeds; a cancelled prompt, or three wrong
    ''' passwords, simply returns.
    ''' </summary>
    Public Shared Sub ShowProtected(owner As IWin32Window)
        If AskAdminPassword(owner, "Publish update") Then ShowUnlocked(owner)
    End Sub

    Public Shared Sub ShowUnlocked(owner As IWin32Window)
        Using dlg = New PublishUpdateDialog()
            dlg.ShowDialog(owner)
        End Using
    End Sub

    ''' <summary>Prompts for the administrator password; returns True if the
    ''' correct one is entered.</summary>
    Public Shared Function AskAdminPassword(owner As IWin32Window, title As String) As Boolean
        ' Empty on the first try, so the form is built without the red problem line; it is set
        ' after the first wrong entry.
        Dim problem = ""
        ' Allows three tries at most; after the third wrong password the loop ends and False is
        ' returned without another prompt.
        For attempt = 1 To 3
            Dim pwd As String
            Using dlg = New PasswordForm(title, "Administrator password required",
                                         "Password", problem)
                ' Cancel, or closing the prompt, ends the whole check at once, whatever attempt it
                ' is.
                If dlg.ShowDialog(owner) <> DialogResult.OK Then Return False
                pwd = dlg.Password
            End Using

            If AdminSettings.Current.CheckPassword(pwd) Then Return True
            ' Logs only the title, never the text that was typed.
            Log.Warn($"{title}: wrong password")
            problem = "Wrong password - please try again."
        Next
        Return False
    End Function

    ''' <summary>
    ''' Small modal prompt with a masked text field; Password is read after it closes with OK and
    ''' before it is disposed.
    ''' </summary>
    Friend NotInheritable Class PasswordForm
        Inherits DialogBase

        Private ReadOnly txt As New TextField(False)
        Public ReadOnly Property Password As String
            Get
                Return txt.Text
            End Get
        End Property

        ''' <summary>Title bar and heading can differ.</summary>
        Public Sub New(title As String, subtitle As String, prompt As String, problem As String)
            SetTitle(title, subtitle)
            ' A problem line under the field needs room of its own.
            ClientSize = New Size(440, If(problem = "", 230, 262))
            txt.Box.UseSystemPasswordChar = True
            txt.Width = 380

            Dim stack = New FlowLayoutPanel With {
                .FlowDirection = FlowDirection.TopDown, .Dock = DockStyle.Fill, .WrapContents = False}
            stack.Controls.Add(Theme.MakeLabel(prompt, True))
            stack.Controls.Add(txt)
            If problem <> "" Then
                Dim errLabel = Theme.MakeLabel(problem, False)
                errLabel.ForeColor = Theme.Danger
                stack.Controls.Add(errLabel)
            End If
            Body.Controls.Add(stack)

            Dim btnOk = AddFooterButton("OK", ButtonKind.Primary, Theme.IconAccept)
            Dim btnCancel = AddFooterButton("Cancel", ButtonKind.Secondary, "")
            ' The buttons' DialogResult values close the modal form themselves, and AcceptButton
            ' and CancelButton map Enter and Esc to them, so no click handlers are needed.
            btnOk.DialogResult = DialogResult.OK
            btnCancel.DialogResult = DialogResult.Cancel
            AcceptButton = btnOk
            CancelButton = btnCancel
            ' Focus starts in the text box so the password can be typed straight away.
            ActiveControl = txt.Box
        End Sub
    End Class

    Private ReadOnly txtUrl As New TextField(False)
    Private ReadOnly lblServer As New Label()
    Private ReadOnly txtSolution As New TextField(False)
    Private ReadOnly txtVersion As New TextField(False)
    Private ReadOnly txtNotes As New TextField(True)
    Private ReadOnly txtOutput As New TextField(False)
    ''' <summary>
    ''' Read-only log box with a fixed-width font and no wrapping, so build output columns line up
    ''' and long lines scroll sideways.
    ''' </summary>
    Private ReadOnly txtLog As New TextBox() With {
        .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both,
        .WordWrap = False, .Font = New Font("Consolas", 8.5F), .BorderStyle = BorderStyle.None,
        .Dock = DockStyle.Fill}
    Private ReadOnly btnBuild As ModernButton
    Private ReadOnly btnExisting As ModernButton
    Private ReadOnly btnClose As ModernButton
    ''' <summary>
    ''' Tooltips stay up for 15 seconds, long enough to read the longer explanations.
    ''' </summary>
    Private ReadOnly _tip As New ToolTip() With {.AutoPopDelay = 15000}
    Private _busy As Boolean
    ''' <summary>
    ''' Version read from the server's manifest by ReadServerAsync; it is Nothing when the manifest
    ''' hasn't been read or reading failed, and CheckBeforePublish then skips the not-newer
    ''' question.
    ''' </summary>
    Private _serverVersion As Version

    Private Sub New()
        SetTitle("Publish update", "Build the installer and update.json for the updater")
        FormBorderStyle = FormBorderStyle.Sizable
        MinimumSize = New Size(820, 640)
        ClientSize = New Size(900, 760)
        Body.AutoScroll = False

        ' --- fields ------------------------------------------------------------
        Dim columns = New TableLayoutPanel() With {
            .Dock = DockStyle.Top, .ColumnCount = 2, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink}
        columns.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        columns.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))

        Dim left = Column()
        Dim urlBtn = ModernButton.Create("Read", ButtonKind.Secondary, Theme.IconRefresh)
        ' Re-reads the manifest from whatever address is typed, refreshing lblServer and
        ' _serverVersion.
        AddHandler urlBtn.Click, Async Sub() Await ReadServerAsync()
        left.Controls.Add(FieldRow("Update address (update.json)", txtUrl, urlBtn))
        _tip.SetToolTip(txtUrl.Box,
            "Every installed copy checks https://updates.example/updates/clfittingtool/update.json. " &
            "Change it here only to test (this computer only).")

        lblServer.AutoSize = True
        lblServer.Font = Theme.SmallFont
        lblServer.ForeColor = Theme.Muted
        lblServer.Margin = New Padding(0, 0, 0, 10)
        left.Controls.Add(lblServer)

        left.Controls.Add(FieldRow("Solution folder (contains ContactLensFittingTool.sln)",
                                   txtSolution, BrowseButton(txtSolution)))
        left.Controls.Add(FieldRow("Output folder (files to upload)", txtOutput,
                                   BrowseButton(txtOutput)))

        Dim right = Column()
        right.Controls.Add(Theme.MakeLabel("New version", True))
        Dim versionRow = New FlowLayoutPanel() With {
            .AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 0, 0, 8)}
        txtVersion.Width = 140
        txtVersion.Margin = New Padding(0, 0, 8, 0)
        Dim incButton = ModernButton.Create("Increase", ButtonKind.Secondary, Theme.IconAdd)
        incButton.Margin = New Padding(0)
        AddHandler incButton.Click, Sub() IncreaseVersion()
        _tip.SetToolTip(incButton,
            "Adds 1 to the last number. Installed copies only update to a higher version.")
        versionRow.Controls.Add(txtVersion)
        versionRow.Controls.Add(incButton)
        right.Controls.Add(versionRow)
        right.Controls.Add(Theme.MakeLabel("What's new (shown to users)", True))
        txtNotes.Height = 150
        txtNotes.Dock = DockStyle.Top
        right.Controls.Add(txtNotes)

        left.Margin = New Padding(0, 0, 12, 0)
        right.Margin = New Padding(12, 0, 0, 0)
        columns.Controls.Add(left, 0, 0)
        columns.Controls.Add(right, 1, 0)

        ' --- log -------------------------------------------------------------------
        Dim logHeading = Theme.MakeSectionLabel("Build output")
        logHeading.Dock = DockStyle.Top

        Dim logHost = New Card() With {.Dock = DockStyle.Fill, .Padding = New Padding(8)}
        logHost.Controls.Add(txtLog)
        ' Docking is laid out from the last added control back, so columns (added last) takes the
        ' top, the heading sits under it and the log card fills what is left; changing the order
        ' of these three Add calls changes the layout.
        Body.Controls.Add(logHost)

        Body.Controls.Add(logHeading)
        Body.Controls.Add(columns)

        ' --- footer ------------------------------------------------------------
        btnBuild = AddFooterButton("Build and publish", ButtonKind.Primary, Theme.IconExport)
        btnClose = AddFooterButton("Close", ButtonKind.Secondary, "")
        btnExisting = AddFooterButton("Use an existing installer…", ButtonKind.Ghost, "")
        AddHandler btnBuild.Click, Async Sub() Await BuildAndPublishAsync()
        AddHandler btnExisting.Click, Sub() PublishExisting()
        ' Close is ignored while a build runs, in addition to SetBusy disabling the button.
        AddHandler btnClose.Click,
            Sub()
                If Not _busy Then DialogResult = DialogResult.Cancel
            End Sub

        ' Fields are filled once the controls exist; the server is read later, in OnShown.
        LoadValues()
    End Sub

    Private Shared Function Column() As TableLayoutPanel
        Dim panel = New TableLayoutPanel() With {
            .ColumnCount = 1, .Dock = DockStyle.Fill, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .GrowStyle = TableLayoutPanelGrowStyle.AddRows}
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Keeps RowCount and RowStyles in step with the controls, with each row auto-sized. It
        ' also docks undocked non-label controls to the top, so fields stretch across the column
        ' while labels keep their natural size.
        AddHandler panel.ControlAdded,
            Sub(s, e)
                panel.RowCount = panel.Controls.Count
                While panel.RowStyles.Count < panel.RowCount
                    panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
                End While
                If e.Control.Dock = DockStyle.None AndAlso Not TypeOf e.Control Is Label Then _
                    e.Control.Dock = DockStyle.Top
            End Sub
        Return panel
    End Function

    ''' <summary>A caption and a field (plus button) filling their column.</summary>
    Private Shared Function FieldRow(label As String, field As TextField,
                                     button As Control) As TableLayoutPanel
        ' Two auto-sized rows: the caption spans both columns, then the field sits in the
        ' stretching column and the optional button in the auto-sized one.
        Dim panel = New TableLayoutPanel() With {
            .ColumnCount = 2, .RowCount = 2, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0, 0, 0, 4), .Dock = DockStyle.Top}
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim caption = Theme.MakeLabel(label, True)
        panel.Controls.Add(caption, 0, 0)
        panel.SetColumnSpan(caption, 2)
        field.Dock = DockStyle.Fill
        field.Margin = New Padding(0, 0, 0, 8)
        panel.Controls.Add(field, 0, 1)
        ' With a Nothing button the second column stays empty and the field still fills the first.
        If button IsNot Nothing Then
            button.Margin = New Padding(8, 0, 0, 8)
            panel.Controls.Add(button, 1, 1)
        End If
        Return panel
    End Function

    Private Function BrowseButton(field As TextField) As Control
        Dim btn As Control = ModernButton.Create("Browse…", ButtonKind.Secondary, "")
        AddHandler btn.Click,
            Sub()
                ' The dialog opens at the folder currently in the field, and the field changes
                ' only when a folder is confirmed.
                Using dlg = New FolderBrowserDialog() With {.SelectedPath = field.Text}
                    If dlg.ShowDialog(Me) = DialogResult.OK Then field.Text = dlg.SelectedPath
                End Using
            End Sub
        Return btn
    End Function

    Private Sub LoadValues()
        Dim settings = Program.Settings
        txtUrl.Text = UpdateService.UpdateUrl
        ' The saved solution folder is used only while it still exists; otherwise it is searched
        ' for upward from the program folder, which can give "".
        txtSolution.Text = If(settings.PublishSolutionFolder <> "" AndAlso
                              Directory.Exists(settings.PublishSolutionFolder),
                              settings.PublishSolutionFolder, FindSolutionFolder())
        ' Default output: "Releases" in the solution folder.
        txtOutput.Text = If(settings.PublishOutputFolder <> "",
                            settings.PublishOutputFolder,
                            If(txtSolution.Text <> "", Path.Combine(txtSolution.Text, "Releases"), ""))
        ' Current version of the source code, so editing only has to be minor.
        txtVersion.Text = If(ReadProjectVersion(), UpdateService.CurrentVersionText)
    End Sub

    Private Sub StoreValues()
        Dim settings = Program.Settings
        Dim url = txtUrl.Text.Trim()
        ' An emptied field goes back to the default - and typing out the
        ' standard address is treated as removing it.
        settings.UpdateUrl = If(
            String.Equals(url, "https://updates.example/updates/clfittingtool/update.json",
                          StringComparison.OrdinalIgnoreCase), "", url)
        settings.PublishSolutionFolder = txtSolution.Text.Trim()
        settings.PublishOutputFolder = txtOutput.Text.Trim()
        ' A failed save is only logged, so publishing goes on with the values still in the fields.
        Try
            settings.Save()
        Catch ex As Exception
            Log.Warn("Publish update: settings not saved: " & ex.Message)
        End Try
    End Sub

    Private Shared Function FindSolutionFolder() As String
        ' The exe sits in ContactLensFittingTool\bin\..., the solution folder
        ' is a few levels above - so climb until the solution file turns up.
        Dim dir = New DirectoryInfo(Program.AppFolder)
        ' Climbs up to the drive root, accepting either solution file format, and returns "" when
        ' neither turns up on the way.
        While dir IsNot Nothing
            If File.Exists(Path.Combine(dir.FullName, "ContactLensFittingTool.sln")) OrElse
               File.Exists(Path.Combine(dir.FullName, "ContactLensFittingTool.slnx")) Then Return dir.FullName
            dir = dir.Parent
        End While
        Return ""
    End Function

    ' --- version in the source code ---------------------------------------------

    Private ReadOnly Property ProjectFile As String
        Get
            ' Both paths are rebuilt from the solution field on each use, so editing the field
            ' changes them at once.
            Return Path.Combine(txtSolution.Text.Trim(),
                                "ContactLensFittingTool", "ContactLensFittingTool.vbproj")
        End Get
    End Property

    Private ReadOnly Property SetupProject As String
        Get
            Return Path.Combine(txtSolution.Text.Trim(),
                                "ContactLensFittingSetup", "ContactLensFittingSetup.wixproj")
        End Get
    End Property

    ''' <summary>
    ''' Captures the text of the first Version tag, ignoring case, with surrounding whitespace left
    ''' out of group 1; for example "&lt;Version&gt; 16.1.1 &lt;/Version&gt;" yields "16.1.1".
    ''' </summary>
    Private Shared ReadOnly VersionTag As New Regex(
        "<Version>\s*([^<]*?)\s*</Version>", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Returns Nothing for a missing file, a missing tag or any read error, so callers can fall
    ''' back.
    ''' </summary>
    Private Function ReadProjectVersion() As String
        Try
            If Not File.Exists(ProjectFile) Then Return Nothing
            Dim match = VersionTag.Match(File.ReadAllText(ProjectFile))
            Return If(match.Success, match.Groups(1).Value, Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub WriteProjectVersion(version As String)
        ' Keep BOM and encoding - only the version, never anything else.
        Dim bytes = File.ReadAllBytes(ProjectFile)
        ' Checks for the UTF-8 byte order mark, so the rewritten file keeps it or leaves it out
        ' just as before.
        Dim hasBom = bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso
                     bytes(1) = &HBB AndAlso bytes(2) = &HBF
        Dim text = File.ReadAllText(ProjectFile)
        ' Throws instead of writing when there is no tag; BuildAndPublishAsync reports that as a
        ' failed publish.
        If Not VersionTag.IsMatch(text) Then Throw New InvalidDataException("No <Version> in " & ProjectFile)
        ' Replaces only the first match, leaving any later Version tags untouched.
        text = VersionTag.Replace(text, "<Version>" & version & "</Version>", 1)
        File.WriteAllText(ProjectFile, text, New UTF8Encoding(hasBom))
    End Sub

    ''' <summary>Raises the version by one: the revision if there is one,
    ''' otherwise the build number.</summary>
    Private Sub IncreaseVersion()
        ' Text that can't be parsed falls back to the running program's version.
        Dim current = UpdateService.ParseVersion(txtVersion.Text)
        If current Is Nothing Then current = UpdateService.CurrentVersion
        Dim [next] As Version
        If current.Revision > 0 Then
            [next] = New Version(current.Major, current.Minor, current.Build, current.Revision + 1)
        Else
            [next] = New Version(current.Major, current.Minor, current.Build + 1)
        End If
        txtVersion.Text = UpdateService.VersionText([next])
    End Sub

    Private Sub AppendLog(line As String)
        ' Process output events can still arrive after the dialog has closed, so lines for a
        ' disposed form are dropped.
        If IsDisposed Then Return
        ' Output handlers run on background threads; BeginInvoke queues the line onto the UI
        ' thread without waiting, and lines keep their order.
        If InvokeRequired Then
            BeginInvoke(Sub() AppendLog(line))
            Return
        End If
        txtLog.AppendText(line & Environment.NewLine)
    End Sub

    Private Sub SetBusy(busy As Boolean)
        ' _busy is what guards against re-entry in both publish methods and in Close; the disabled
        ' buttons and the wait cursor are its visible side.
        _busy = busy
        btnBuild.Enabled = Not busy
        btnExisting.Enabled = Not busy
        btnClose.Enabled = Not busy
        UseWaitCursor = busy
    End Sub

    Private Sub Warn(text As String)
        MessageDialog.Show(Me, text, "Publish update", MessageBoxButtons.OK,
                           MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
    End Sub

    ''' <summary>Checks everything a publish needs; returns the version, or
    ''' Nothing if something is missing (and says what).</summary>
    Private Function CheckBeforePublish(needSource As Boolean) As Version
        ' Checks run in order, and the first one that fails warns and returns Nothing.
        Dim v = UpdateService.ParseVersion(txtVersion.Text)
        If v Is Nothing Then
            Warn("Enter the new version number, for example 16.1.1.")
            Return Nothing
        End If

        ' Only the build path needs the project files; publishing an existing installer skips this
        ' check.
        If needSource AndAlso (Not File.Exists(ProjectFile) OrElse
                               Not File.Exists(SetupProject)) Then
            Warn("ContactLensFittingTool\ContactLensFittingTool.vbproj and " &
                 "ContactLensFittingSetup\ContactLensFittingSetup.wixproj were not found in " &
                 "the solution folder:" & Environment.NewLine & txtSolution.Text)
            Return Nothing
        End If
        If txtOutput.Text.Trim() = "" Then
            Warn("Choose the output folder.")
            Return Nothing
        End If

        ' Installed copies only update to a higher version - caught here, not
        ' after the upload.
        If _serverVersion IsNot Nothing AndAlso v <= _serverVersion AndAlso
           MessageDialog.Show(Me,
               $"Version {UpdateService.VersionText(v)} is not newer than the version " &
               $"on the server ({UpdateService.VersionText(_serverVersion)}), so " &
               "installed copies will not offer it. Publish anyway?",
               "Publish update", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
               MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return Nothing
        ' Reaching here means every check passed, or the not-newer question was answered Yes; that
        ' question defaults to No, so pressing Enter cancels.
        Return v
    End Function

    Private Sub PublishExisting()
        ' Ignored while a build runs.
        If _busy Then Return
        ' Checks come before the file chooser, so a bad version or a missing output folder is
        ' reported before any file is picked.
        Dim v = CheckBeforePublish(needSource:=False)
        If v Is Nothing Then Return
        Using dlg = New OpenFileDialog() With {.Filter = "Windows Installer (*.msi)|*.msi"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Settings are saved only once an installer is chosen, so cancelling the chooser
            ' leaves them unchanged.
            StoreValues()
            txtLog.Clear()
            Try
                ' Any exception from copying, hashing or the manifest check ends up here as a log
                ' entry and a warning; this path runs synchronously and doesn't use the busy
                ' state.
                WriteRelease(dlg.FileName, v)
            Catch ex As Exception
                Log.Error("Publish update", ex)
                Warn("Publishing failed: " & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>Takes the finished installer into the output folder and
    ''' writes update.json next to it - the two things that get uploaded to
    ''' the update server.</summary>
    Private Sub WriteRelease(msiSource As String, v As Version)
        Dim versionText = UpdateService.VersionText(v)
        Dim outDir = txtOutput.Text.Trim()
        ' Creates the output folder with any missing parents; an existing folder is left as it is.
        Directory.CreateDirectory(outDir)

        Dim fileName = UpdateService.InstallerFileName(v)
        Dim dest = Path.Combine(outDir, fileName)
        ' When the chosen installer already sits at the target path, copying it onto itself would
        ' fail, so the copy is skipped; otherwise an existing file of that name is overwritten.
        If Not String.Equals(Path.GetFullPath(msiSource), Path.GetFullPath(dest),
                             StringComparison.OrdinalIgnoreCase) Then
            File.Copy(msiSource, dest, True)
        End If

        ' Size and hash come from the copy in the output folder, which is the file that gets
        ' uploaded.
        Dim size As Long = New FileInfo(dest).Length
        Dim sha256 = UpdateService.FileSha256(dest)
        ' The manifest holds the product, the version, the release day as invariant yyyy-MM-dd,
        ' the file name without a folder, the size, the hash and the notes. The relaxed encoder
        ' writes non-ASCII text in the notes as it is rather than as escapes.
        Dim manifest = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
            {"product", Program.ProductTitle},
            {"version", versionText},
            {"released", DateTime.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)},
            {"file", fileName},
            {"size", size},
            {"sha256", sha256},
            {"notes", txtNotes.Text.Trim()}},
            New JsonSerializerOptions With {
                .WriteIndented = True, .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping})

        Dim manifestPath = Path.Combine(outDir, UpdateService.ManifestFileName)
        ' Written as UTF-8 without a byte order mark.
        File.WriteAllText(manifestPath, manifest, New UTF8Encoding(False))

        ' ParseManifest checks the result is well-formed before anything is
        ' uploaded against it.
        UpdateService.ParseManifest(manifest, txtUrl.Text.Trim())

        Dim baseUrl = txtUrl.Text.Trim()
        ' Keeps everything up to and including the last slash, so ".../updates/app/update.json"
        ' gives ".../updates/app/"; with no slash at all, LastIndexOf gives -1 and baseUrl becomes
        ' "".
        baseUrl = baseUrl.Substring(0, baseUrl.LastIndexOf("/"c) + 1)

        AppendLog($"Written {dest} ({size:N0} bytes)")
        AppendLog($"Written {manifestPath}")
        AppendLog($"Upload both files to {baseUrl}")
        AppendLog("Upload the .msi first, then update.json (so nobody is offered " &
                  "a file that isn't there yet).")
        Log.Info($"Published update {versionText}: {dest}")
        ' Opens Explorer with the new installer selected, ready for uploading.
        Process.Start(New ProcessStartInfo("explorer.exe",
            $"/select,""{dest}""") With {.UseShellExecute = True})

        MessageDialog.Show(Me, $"Version {versionText} is ready in{Environment.NewLine}" &
                                outDir & $"{Environment.NewLine}{Environment.NewLine}" &
                                $"Upload {fileName} and then update.json to" & Environment.NewLine &
                                baseUrl,
                           "Publish update", MessageBoxButtons.OK, MessageBoxIcon.Information,
                           MessageBoxDefaultButton.Button1)
    End Sub

    ''' <summary>
    ''' Async Sub because it overrides a void method; the server is read after the dialog is
    ''' visible, so the window doesn't wait on the network.
    ''' </summary>
    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Await ReadServerAsync()
    End Sub

    ''' <summary>Reads update.json from the server and shows whether the
    ''' address works and which version has been published to it.</summary>
    Private Async Function ReadServerAsync() As Task
        lblServer.Text = "Reading the server…"
        Try
            Dim manifest = Await UpdateService.ReadManifestAsync(txtUrl.Text.Trim(), CancellationToken.None)
            _serverVersion = manifest.Version
            lblServer.Text = $"The server has version {manifest.VersionText}" &
                             If(manifest.Released = "", "", $" (released {manifest.Released})") & "."
        Catch ex As Exception
            ' Any failure, including a bad address, clears the server version so that an old value
            ' can't drive a stale comparison.
            _serverVersion = Nothing
            lblServer.Text = "No update.json on the server yet (or it can't be read): " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs a command in the solution folder, streams its output and error lines into the log and
    ''' returns its exit code; callers treat anything but 0 as failure.
    ''' </summary>
    Private Async Function RunAsync(exe As String, args As String) As Task(Of Integer)
        AppendLog($"> {exe} {args}")
        Dim psi = New ProcessStartInfo(exe, args) With {
            .UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True,
            .WorkingDirectory = txtSolution.Text.Trim(),
            .StandardOutputEncoding = Encoding.UTF8,
            .StandardErrorEncoding = Encoding.UTF8}
        Using proc = New Process() With {.StartInfo = psi, .EnableRaisingEvents = True}
            AddHandler proc.OutputDataReceived,
                Sub(s, e)
                    If e.Data IsNot Nothing Then AppendLog(e.Data)
                End Sub
            AddHandler proc.ErrorDataReceived,
                Sub(s, e)
                    If e.Data IsNot Nothing Then AppendLog(e.Data)
                End Sub
            ' Reading can only begin after Start; both streams are read asynchronously, so neither
            ' pipe fills up and stalls the tool.
            proc.Start()
            proc.BeginOutputReadLine()
            proc.BeginErrorReadLine()
            ' Waiting on a pool thread keeps the UI responsive. The parameterless WaitForExit also
            ' waits until redirected output has been handled, so the log is complete before the
            ' exit code is read.
            Await Task.Run(Sub() proc.WaitForExit())
            Return proc.ExitCode
        End Using
    End Function

    ''' <summary>Builds and packages the program (and with it the installer),
    ''' then writes the files for the update server.</summary>
    Private Async Function BuildAndPublishAsync() As Task
        If _busy Then Return
        Dim v = CheckBeforePublish(needSource:=True)
        If v Is Nothing Then Return
        ' Values are saved before building, so a failing build still keeps the folders and
        ' address.
        StoreValues()
        txtLog.Clear()
        ' Busy from here on; every Return inside the Try still passes through Finally, which
        ' clears it.
        SetBusy(True)
        Try
            Dim versionText = UpdateService.VersionText(v)
            ' The program's version number comes from the vbproj - so it is
            ' set there first.
            If ReadProjectVersion() <> versionText Then
                ' The vbproj keeps this new version even if a later step fails.
                WriteProjectVersion(versionText)
                AppendLog($"<Version> in ContactLensFittingTool.vbproj set to {versionText}")
            End If

            ' The program is published first, then the setup project only
            ' packages the ready output.
            Dim setupFolder = Path.GetDirectoryName(SetupProject)
            ' The publish output goes into the setup project's obj\publish\Release folder, which
            ' the setup build then packages.
            Dim outDir = Path.Combine(setupFolder, "obj", "publish", "Release")
            ' Taken before any build step, and used later to pick only an .msi from this run.
            Dim startedAt = DateTime.Now
            ' Clears an earlier publish, so files left over from it can't end up in this
            ' installer.
            If Directory.Exists(outDir) Then Directory.Delete(outDir, True)

            ' Restores packages for the win-x64 runtime first, since the publish below targets
            ' that runtime.
            Dim rc = Await RunAsync("dotnet",
                $"restore ""{ProjectFile}"" -r win-x64 -nologo -v:m")
            If rc <> 0 Then
                Warn("Restoring the packages failed - see the build output.")
                Return
            End If

            ' Self-contained win-x64 publish without debug symbols, written straight into outDir.
            Dim publishArgs =
                $"publish ""{ProjectFile}"" -c Release -r win-x64 " &
                "--self-contained true -p:DebugType=None -p:DebugSymbols=false " &
                $"-nologo -v:m -o ""{outDir}"""
            rc = Await RunAsync("dotnet", publishArgs)
            If rc <> 0 Then
                Warn("Publishing Contact Lens Fitting Tool failed - see the build output.")
                Return
            End If

            ' What counts is the version in the built program's file.
            Dim builtExe = Path.Combine(outDir, "ContactLensFittingTool.exe")
            If Not File.Exists(builtExe) Then
                Warn("Publishing did not produce ContactLensFittingTool.exe in " & outDir)
                Return
            End If
            ' Compares the built exe's assembly version with v, so the installer can't carry a
            ' different number from the manifest.
            Dim builtVersion = UpdateService.Normalise(
                AssemblyName.GetAssemblyName(builtExe).Version)
            If builtVersion <> v Then
                Warn($"The program was built as version {UpdateService.VersionText(builtVersion)}, " &
                     $"not {versionText}. Nothing was published.")
                Return
            End If

            ' Each language sits in its own file next to the program
            ' (Lang\Strings-xx.json), not in a satellite assembly.
            Dim satellites = Directory.GetFiles(outDir,
                "ContactLensFittingTool.resources.dll", SearchOption.AllDirectories)
            If satellites.Length > 0 Then
                Warn("The translations were built into separate files (" &
                     String.Join(", ", satellites) &
                     "). Name them Lang\Strings-xx.json, not Strings.xx.json.")
                Return
            End If

            AppendLog($"Published Contact Lens Fitting Tool {versionText} " &
                      $"to {outDir}")

            ' --no-incremental forces a full rebuild of the installer.
            rc = Await RunAsync("dotnet",
                $"build ""{SetupProject}"" -c Release --no-incremental " &
                "-nologo -v:m -p:AppPrePublished=true")
            If rc <> 0 Then
                Warn("Building the installer failed - see the build output.")
                Return
            End If

            ' The newest .msi from ContactLensFittingSetup\bin that was built in
            ' this run. The timestamp carries a margin so a build that finishes
            ' the same second is not skipped.
            Dim msi = Directory.EnumerateFiles(Path.Combine(setupFolder, "bin"),
                        "*.msi", SearchOption.AllDirectories).Select(Function(f) New FileInfo(f)) _
                      .Where(Function(f) f.LastWriteTime >= startedAt.AddMinutes(-1)) _
                      .OrderByDescending(Function(f) f.LastWriteTime).FirstOrDefault()
            ' For example, with startedAt at 10:00:30 any .msi written at 09:59:30 or later
            ' qualifies, and the newest wins; older files in bin are ignored, and finding none
            ' stops here.
            If msi Is Nothing Then
                Warn("The build finished but no new .msi was found under " &
                     "ContactLensFittingSetup\bin.")
                Return
            End If

            ' The same final step as PublishExisting, now with the freshly built installer.
            WriteRelease(msi.FullName, v)
        Catch ex As Exception
            Log.Error("Publish update", ex)
            ' The error also goes into the log, so it appears below the command output.
            AppendLog("Error: " & ex.Message)
            Warn("Publishing failed: " & ex.Message)
        Finally
            ' The form may have been disposed during an await; otherwise the buttons and cursor
            ' are restored after success, an early Return or an exception.
            If Not IsDisposed Then SetBusy(False)
        End Try
    End Function
End Class
