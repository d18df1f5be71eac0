' Shows an available update, lets the user install it, skip that version or postpone, and can
' first run an update check when it is opened without update info. `_info` drives the display:
' `ShowInfo` rebuilds the labels and footer from it, and a check started from `OnShown` may fill
' it later. `InstallAsync` downloads through `UpdateService` with a cancellation source that
' "Later"/"Cancel" and closing the form can trigger, reports progress to the bar, asks for
' confirmation, then starts the installer and closes with OK. `_busy` is shared by the check and
' the download, so buttons and the wait cursor follow whichever is running.
Imports System.Threading

''' <summary>
''' The update dialog: shows what is new and downloads + runs the installer.
''' It can start with no update at all — then it first looks for one. The
''' settings are saved once more after the installer has been started.
''' </summary>
Public Class UpdateDialog
    Inherits DialogBase

    ''' <summary>
    ''' Nothing means no update is known; `CheckNowAsync` may replace it with the result of a check.
    ''' </summary>
    Private _info As UpdateInfo

    Private ReadOnly lblVersions As New Label()
    Private ReadOnly txtNotes As New TextField(True)
    Private ReadOnly lblNotes As Label = Theme.MakeLabel(Lang.Tr("What's new"), True)
    Private ReadOnly bar As New ProgressBar() With {.Height = 10, .Style = ProgressBarStyle.Continuous,
                                                    .Visible = False, .Margin = New Padding(0, 4, 0, 6)}
    Private ReadOnly lblStatus As New Label()
    Private ReadOnly chkAtStart As New CheckBox()
    Private ReadOnly btnInstall As ModernButton
    Private ReadOnly btnSkip As ModernButton
    Private ReadOnly btnClose As ModernButton

    ' Set during the download; cancelling it aborts the download.
    Private _cts As CancellationTokenSource
    ''' <summary>
    ''' True while a check or download runs; `InstallAsync` refuses to start again while it is set.
    ''' </summary>
    Private _busy As Boolean

    Public Sub New(Optional info As UpdateInfo = Nothing)
        _info = info
        SetTitle(Lang.Tr("Software update"), Program.ProductTitle)
        ClientSize = New Size(640, 470)
        Body.AutoScroll = False

        ' ---- Body: version(s), what is new and whether to check at start ----
        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 6}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For r = 0 To 5
            ' Only the notes row (index 2) is sized by percentage, so the notes box takes all
            ' spare height and every other row fits its content.
            layout.RowStyles.Add(New RowStyle(If(r = 2, SizeType.Percent, SizeType.AutoSize), 100))
        Next

        lblVersions.AutoSize = True
        lblVersions.MaximumSize = New Size(580, 0)
        lblVersions.Font = Theme.StrongFont
        lblVersions.ForeColor = Theme.Ink
        lblVersions.Margin = New Padding(0, 4, 0, 10)
        layout.Controls.Add(lblVersions, 0, 0)

        lblNotes.Margin = New Padding(0, 0, 0, 4)
        layout.Controls.Add(lblNotes, 0, 1)

        txtNotes.Dock = DockStyle.Fill
        txtNotes.Margin = New Padding(0, 0, 0, 10)
        txtNotes.Box.ReadOnly = True
        layout.Controls.Add(txtNotes, 0, 2)

        bar.Dock = DockStyle.Top
        layout.Controls.Add(bar, 0, 3)

        lblStatus.AutoSize = True
        lblStatus.MaximumSize = New Size(580, 0)
        lblStatus.Margin = New Padding(0, 0, 0, 8)
        lblStatus.Font = Theme.SmallFont
        lblStatus.ForeColor = Theme.Muted
        layout.Controls.Add(lblStatus, 0, 4)

        chkAtStart.Text = Lang.Tr("Check for updates when the program starts")
        chkAtStart.AutoSize = True
        chkAtStart.Checked = Program.Settings.UpdateCheckAtStart
        ' Every toggle is written to disk at once, independently of how the dialog is closed.
        AddHandler chkAtStart.CheckedChanged,
            Sub()
                Program.Settings.UpdateCheckAtStart = chkAtStart.Checked
                SaveSettings()
            End Sub
        layout.Controls.Add(chkAtStart, 0, 5)

        Body.Controls.Add(layout)

        btnInstall = AddFooterButton(Lang.Tr("Install update"), ButtonKind.Primary, Theme.IconExport)
        btnClose = AddFooterButton(Lang.Tr("Later"), ButtonKind.Secondary, "")
        btnSkip = AddFooterButton(Lang.Tr("Skip this version"), ButtonKind.Ghost, "")

        AddHandler btnInstall.Click, Sub() Install()
        AddHandler btnClose.Click, Sub() CloseOrCancel()
        AddHandler btnSkip.Click,
            Sub()
                ' With no info there is no version to remember, so skipping then just closes the
                ' dialog.
                If _info IsNot Nothing Then
                    Program.Settings.UpdateSkipVersion = _info.VersionText
                    SaveSettings()
                End If
                DialogResult = DialogResult.Cancel
            End Sub

        ShowInfo()
    End Sub

    ''' <summary>
    ''' Save failures are only logged, so the checkbox, skip and install paths never fail because
    ''' settings could not be written.
    ''' </summary>
    Private Shared Sub SaveSettings()
        Try
            Program.Settings.Save()
        Catch ex As Exception
            Log.Warn("Could not save settings: " & ex.Message)
        End Try
    End Sub

    ' Rebuilds the version line, the notes and the footer for the current info.
    Private Sub ShowInfo()
        Dim has = _info IsNot Nothing
        If has Then
            ' The release line is appended on a new line only when `Released` is non-empty.
            lblVersions.Text = String.Concat(Lang.Tr("Version {0} is available (you have {1}).",
                                                      _info.VersionText, UpdateService.CurrentVersionText),
                                             If(_info.Released = "", "", Environment.NewLine & Lang.Tr("Released {0}", _info.Released)))
            ' Line endings are unified in two steps: first every CRLF becomes LF, then every LF
            ' becomes CRLF, so "a\nb\r\nc" ends up as "a\r\nb\r\nc", which a multiline TextBox
            ' shows as three lines.
            txtNotes.Text = If(_info.Notes, "").Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
            lblStatus.Text = Lang.Tr("Your settings are kept. Windows will ask for permission to install.")
        Else
            ' Without info the status line is left as it is, so a message set by a failed check
            ' stays visible.
            lblVersions.Text = Lang.Tr("This is version {0}.", UpdateService.CurrentVersionText)
        End If
        ' Notes are hidden unless there is an update and its text is not blank.
        Dim showNotes = has AndAlso txtNotes.Text.Trim <> ""
        lblNotes.Visible = showNotes
        txtNotes.Visible = showNotes
        btnInstall.Visible = has
        btnSkip.Visible = has
        btnClose.Text = If(has, Lang.Tr("Later"), Lang.Tr("Close"))
    End Sub

    ''' <summary>
    ''' The close button stays enabled on purpose, so it can act as Cancel during a download.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        _busy = busy
        btnInstall.Enabled = Not busy
        btnSkip.Enabled = Not busy
        UseWaitCursor = busy
    End Sub

    ' While a download runs, "Later" becomes "Cancel" and stops it.
    Private Sub CloseOrCancel()
        ' During the check `_cts` is Nothing, so pressing the button then closes the dialog rather
        ' than cancelling anything.
        If _busy AndAlso _cts IsNot Nothing Then
            _cts.Cancel()
        Else
            DialogResult = DialogResult.Cancel
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Closing the window mid-download cancels it; the download task then ends in its
        ' cancellation branch.
        If _busy AndAlso _cts IsNot Nothing Then _cts.Cancel()
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub OnShowDownloadProgress(p As Integer)
        ' A report posted before the download ended may arrive after it: the status line then
        ' keeps the final message.
        If _cts Is Nothing Then Return
        ' The value is clamped to 0–100 because `ProgressBar.Value` throws outside its default
        ' range; a report of 105 sets the bar to 100.
        bar.Value = Math.Max(0, Math.Min(100, p))
        lblStatus.Text = Lang.Tr("Downloading version {0}… {1}%", _info.VersionText, p)
    End Sub

    ' ---- No update info known yet: check for one first --------------------
    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' A check runs only when the dialog was built without update info; otherwise the given
        ' info is shown as is.
        If _info Is Nothing Then Await CheckNowAsync()
    End Sub

    Private Async Function CheckNowAsync() As Task
        SetBusy(True)
        lblStatus.Text = Lang.Tr("Checking for updates…")
        Try
            ' The check uses `CancellationToken.None`, so the Cancel button cannot stop it; it
            ' only closes the dialog.
            _info = Await UpdateService.CheckAsync(CancellationToken.None)
            If _info Is Nothing Then
                lblVersions.Text = Lang.Tr("You have the latest version ({0}).", UpdateService.CurrentVersionText)
                lblStatus.Text = ""
            Else
                ShowInfo()
            End If
        Catch ex As Exception
            Log.Warn("Update check failed: " & ex.Message)
            lblVersions.Text = Lang.Tr("This is version {0}.", UpdateService.CurrentVersionText)
            lblStatus.Text = Lang.Tr("Could not check for updates: {0}", ex.Message)
        Finally
            SetBusy(False)
        End Try
    End Function

    ' ---- Downloading and starting the installer ---------------------------
    Private Async Function InstallAsync() As Task
        ' This guard ignores a second click while a download or check is running, and ignores the
        ' call when no update is known.
        If _info Is Nothing OrElse _busy Then Return
        SetBusy(True)
        btnClose.Text = Lang.Tr("Cancel")
        bar.Value = 0
        bar.Visible = True
        lblStatus.Text = Lang.Tr("Downloading version {0}…", _info.VersionText)
        ' A fresh source per download, so a cancelled earlier attempt does not affect a new one.
        _cts = New CancellationTokenSource()

        Try
            ' `Progress(Of T)` created here captures the UI context, so `OnShowDownloadProgress`
            ' runs on the UI thread and may touch controls.
            Dim progress As New Progress(Of Integer)(AddressOf OnShowDownloadProgress)
            Dim outputPath As String = Await UpdateService.DownloadAsync(_info, progress, _cts.Token)

            ' Any answer other than Yes keeps the dialog open with a status message; the `Finally`
            ' block still resets the busy state.
            If MessageDialog.Show(Me,
                    Lang.Tr("Version {0} has been downloaded. {1} will close, install the update and start again. Install now?",
                            _info.VersionText, Program.ProductTitle),
                    Lang.Tr("Software update"), MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                    MessageBoxDefaultButton.Button1) <> DialogResult.Yes Then
                lblStatus.Text = Lang.Tr("The update was not installed.")
                Return
            End If

            ' Settings are saved again after the installer has started and before the dialog
            ' closes with OK.
            UpdateService.StartInstall(outputPath)
            SaveSettings()
            ' OK closes the dialog; MainForm.CheckForUpdates then closes the main window too.
            DialogResult = DialogResult.OK
        Catch ex As OperationCanceledException
            lblStatus.Text = Lang.Tr("Download cancelled.")
        Catch ex As Exception
            Log.Error("Update download", ex)
            lblStatus.Text = Lang.Tr("The update could not be downloaded: {0}", ex.Message)
        Finally
            bar.Visible = False
            ' The `?.` covers the case where `_cts` is already Nothing.
            _cts?.Dispose()
            _cts = Nothing
            ' Once the OK result has closed the dialog, the form may already be disposed, so its
            ' controls are only touched while it still exists.
            If Not IsDisposed Then
                SetBusy(False)
                btnClose.Text = Lang.Tr("Later")
            End If
        End Try
    End Function

    ''' <summary>
    ''' The Async Sub wrapper lets the click handler await the download; errors from the download
    ''' itself are caught inside `InstallAsync`.
    ''' </summary>
    Private Async Sub Install()
        Await InstallAsync()
    End Sub
End Class
