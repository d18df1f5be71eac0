''' <summary>The Admin tools: publish a new version, and manage this computer's own administrator
''' password.</summary>
Public NotInheritable Class AdminDialog
    Inherits DialogBase

    ''' <summary>The width of the content.</summary>
    Private Const ContentWidth As Integer = 560

    ''' <summary>Asks for the password and, if it is right, shows the Admin window; does nothing if it
    ''' is cancelled or wrong.</summary>
    Public Shared Sub ShowProtected(owner As IWin32Window)
        ' The password is checked before any window is built, so a cancelled or wrong password
        ' never creates the Admin window.
        If Not PublishUpdateDialog.AskAdminPassword(owner, "Admin") Then Return
        Log.Info("Admin window opened")
        Using dlg As New AdminDialog()
            dlg.ShowDialog(owner)
        End Using
    End Sub

    Private Sub New()
        SetTitle("Admin", "Tools for Minerex Software Solutions")
        ClientSize = New Drawing.Size(680, 500)

        Dim sections As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True,
            .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .BackColor = Theme.Surface,
            .Padding = New Padding(0, 8, 0, 0)}

        ' By the time this button can be clicked, ShowProtected has already checked the password
        ' to open this window.
        Dim btnPublish = Button("Publish update…", Theme.IconExport, Sub() PublishUpdateDialog.ShowUnlocked(Me), ButtonKind.Primary)
        sections.Controls.Add(Section("Releases",
            Hint("Sets the new version, builds Contact Lens Fitting Tool and the installer, and writes the installer and update.json to upload to the update server. Only on the computer that builds the releases (with ContactLensFittingTool.sln)."),
            Row(btnPublish)))

        ' The administrator password for this computer - changed here, or wiped back to the built-in one.
        Dim btnChange = Button("Change password…", Theme.IconLock, Sub() ChangePassword(), ButtonKind.Secondary)
        ' btnReset is a ReadOnly field, so it can only be assigned in the constructor. It must
        ' exist before ShowPasswordState runs at the end.
        btnReset = Button("Use the built-in password", Theme.IconRefresh, Sub() ResetPassword(), ButtonKind.Secondary)
        ' A zero height in MaximumSize caps only the width, so the text wraps at the card width
        ' and the label grows downwards.
        lblPassword.MaximumSize = New Size(ContentWidth, 0)
        lblPassword.Margin = New Padding(0, 0, 0, 10)
        sections.Controls.Add(Section("Security",
            lblPassword,
            Row(btnChange, btnReset)))

        Body.Controls.Add(sections)
        Dim closeButton = AddFooterButton("Close", ButtonKind.Secondary, "")
        ' Close returns Cancel and is also the CancelButton, so Esc closes the window the same
        ' way.
        closeButton.DialogResult = DialogResult.Cancel
        CancelButton = closeButton

        ' This runs last, once lblPassword and btnReset are set up, so the text and the Reset
        ' button match the stored setting from the moment the window opens.
        ShowPasswordState()
    End Sub

    ' A titled card holding the field rows of one area of the window, and the shared pieces of those rows.

    Private Shared Function Section(title As String, ParamArray items As Control()) As Control
        Dim card As New SettingsCard(ContentWidth)
        Dim header = Theme.MakeSectionLabel(title)
        header.Margin = New Padding(0, 0, 0, 8)
        card.Controls.Add(header)
        For Each control In items
            card.Controls.Add(control)
        Next
        Return card
    End Function

    Private Shared Function Hint(text As String) As Label
        Dim label = Theme.MakeLabel(text, True)
        label.MaximumSize = New Size(ContentWidth, 0)
        label.Margin = New Padding(0, 0, 0, 10)
        Return label
    End Function

    Private Shared Function Row(ParamArray items As Control()) As Control
        Dim flow As New FlowLayoutPanel With {.FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0, 2, 0, 6), .MaximumSize = New Size(ContentWidth, 0),
            .BackColor = Theme.Surface}
        For Each control In items
            flow.Controls.Add(control)
        Next
        Return flow
    End Function

    Private Shared Function Button(text As String, glyph As String, click As System.Action,
                                   Optional kind As ButtonKind = ButtonKind.Secondary) As ModernButton
        Dim b = ModernButton.Create(text, kind, glyph)
        b.Margin = New Padding(0, 0, 10, 4)
        AddHandler b.Click, Sub() click()
        Return b
    End Function

    ''' <summary>Shows whether this computer is using its own administrator password or the built-in
    ''' one, and offers to go back to the built-in one where this computer has its own.</summary>
    Private Sub ShowPasswordState()
        Dim own = AdminSettings.Current.HasOwnPassword
        lblPassword.Text = If(own,
            "This computer uses its own administrator password (set with Change password).",
            "This computer uses the built-in administrator password. Change password sets one for this computer only (kept in %AppData%\ContactLensFittingTool\Admin.json).")
        ' Going back to the built-in password only makes sense where this computer has its own.
        btnReset.Visible = own
    End Sub

    ''' <summary>Asks for a new password, in the same dialog the password-locked windows use.</summary>
    Private Function AskNew(prompt As String, problem As String) As String
        Using dlg As New PublishUpdateDialog.PasswordForm("Change password",
            "New administrator password for this computer", prompt, problem)
            ' Any result but OK, including closing the box, returns Nothing, which the callers
            ' treat as cancelling.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            Return dlg.Password
        End Using
    End Function

    ''' <summary>Asks for a new password (twice, so a typo isn't locked in) and stores a personal copy
    ''' of it for this computer.</summary>
    Private Sub ChangePassword()
        ' The first prompt shows no problem. Each failed round sets the message that the next
        ' prompt shows.
        Dim problem = ""
        Dim newPassword As String
        Do
            ' The minimum is 6 characters, counted by Length; for example, a 5-character password
            ' is refused and asked for again.
            newPassword = AskNew(String.Format("New password (at least {0} characters)", AdminSettings.MinimumLength), problem)
            ' Cancelling either prompt returns before anything is stored.
            If newPassword Is Nothing Then Return
            If newPassword.Length < AdminSettings.MinimumLength Then
                problem = String.Format("The password must have at least {0} characters.", AdminSettings.MinimumLength)
                Continue Do
            End If
            ' The confirmation opens with no problem shown. If it doesn't match, the loop starts
            ' over from the first prompt with the mismatch message.
            Dim again = AskNew("Type the new password again", "")
            If again Is Nothing Then Return
            If again = newPassword Then
                Exit Do
            End If
            problem = "The two passwords were not the same - please try again."
        Loop

        Try
            ' This is only reached with a password of at least 6 characters that was typed the
            ' same twice.
            AdminSettings.Current.SetPassword(newPassword)
        Catch ex As Exception
            Log.Error("Admin password not saved", ex)
            MessageDialog.Show(Me, "The password could not be saved." & Environment.NewLine &
                Environment.NewLine & ex.Message,
                "Change password", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return
        End Try

        Log.Info("Admin password changed")
        ' Refreshes the label and shows the Reset button now that this computer has its own
        ' password.
        ShowPasswordState()
        MessageDialog.Show(Me, "The administrator password has been changed on this computer.",
            "Change password", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
    End Sub

    ''' <summary>Forgets the personal copy of the password, back to the one built into the program.</summary>
    Private Sub ResetPassword()
        ' Anything but Yes, including closing the box, leaves the password as it is.
        If MessageDialog.Show(Me, "Go back to the built-in administrator password on this computer?",
            "Admin", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) <> DialogResult.Yes Then Return
        Try
            AdminSettings.Current.ResetPassword()
        Catch ex As Exception
            Log.Error("Admin password not reset", ex)
            MessageDialog.Show(Me, ex.Message, "Admin", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Return
        End Try
        Log.Info("Admin password reset to the built-in one")
        ' Hides the Reset button again, since the built-in password is now in use.
        ShowPasswordState()
    End Sub

End Class
