Option Explicit On
Option Strict On

''' <summary>
''' Themed modal message box built on DialogBase. The constructor is private, so callers reach it
''' only through the shared Show overloads, and the result is the DialogResult of the button that
''' was clicked.
''' </summary>
Public Class MessageDialog
    Inherits DialogBase

    ''' <summary>
    ''' Keeps the message text apart from the label so that Ctrl+C can copy it together with the
    ''' caption.
    ''' </summary>
    Private ReadOnly _message As String
    Private Const IconWarningGlyph As String = ChrW(&HE7BA)
    Private Const IconErrorGlyph As String = ChrW(&HEA39)
    Private Const IconQuestionGlyph As String = ChrW(&HE9CE)

    Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons,
                                icon As MessageBoxIcon) As DialogResult
        ' Passing Nothing as the owner makes the dialog centre on the screen and show in the
        ' taskbar, with Button1 as the default.
        Return Show(Nothing, text, caption, buttons, icon, MessageBoxDefaultButton.Button1)
    End Function

    Public Shared Function Show(owner As IWin32Window, text As String, caption As String, buttons As MessageBoxButtons,
                                icon As MessageBoxIcon, Optional defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult
        ' Using disposes the form after ShowDialog returns, because a form shown modally is only
        ' hidden when it closes, not disposed.
        Using dialog As New MessageDialog(text, caption, buttons, icon, defaultButton)
            If owner Is Nothing Then
                dialog.StartPosition = FormStartPosition.CenterScreen
                dialog.ShowInTaskbar = True
                Return dialog.ShowDialog()
            End If
            Return dialog.ShowDialog(owner)
        End Using
    End Function

    Private Sub New(messageText As String, caption As String, buttons As MessageBoxButtons, messageIcon As MessageBoxIcon,
                    defaultButton As MessageBoxDefaultButton)
        ' A null message becomes an empty string. An empty or null caption falls back to
        ' Program.ProductTitle.
        _message = If(messageText, "")
        Me.Text = If(String.IsNullOrEmpty(caption), Program.ProductTitle, caption)

        Header.Visible = False
        Body.Padding = New Padding(24, 24, 28, 16)

        Dim content As New TableLayoutPanel With {
            .ColumnCount = 2, .RowCount = 1,
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top, .Margin = New Padding(0)
        }
        ' The auto-sized first column fits the icon, and the second column takes the remaining
        ' width, so the message wraps beside the icon.
        content.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        Dim glyph As String = ""
        Dim glyphColor As Color = Theme.Primary
        ' Hand and Stop share their value with Error, Exclamation with Warning, and Asterisk with
        ' Information, so they map here too. None leaves the glyph empty and no icon is shown.
        Select Case messageIcon
            Case MessageBoxIcon.Error
                glyph = IconErrorGlyph
                glyphColor = Theme.Danger
            Case MessageBoxIcon.Warning
                glyph = IconWarningGlyph
                glyphColor = Theme.Warning
            Case MessageBoxIcon.Question
                glyph = IconQuestionGlyph
                glyphColor = Theme.Primary
            Case MessageBoxIcon.Information
                glyph = Theme.IconInfo
                glyphColor = Theme.Primary
        End Select
        ' The icon appears only when a glyph was chosen and Theme.IconFont is set. The label uses
        ' that font's family at 22 points.
        If glyph <> "" AndAlso Theme.IconFont IsNot Nothing Then
            Dim iconLabel As New Label With {
                .Text = glyph, .Font = New Font(Theme.IconFont.FontFamily, 22.0F),
                .ForeColor = glyphColor, .AutoSize = True, .Margin = New Padding(0, 0, 16, 0)
            }
            content.Controls.Add(iconLabel, 0, 0)
        End If

        ' A maximum width of 460 with a height of 0 lets the auto-sized label wrap at 460 pixels
        ' and grow downward without limit.
        Dim messageLabel As New Label With {
            .Text = If(messageText, ""), .AutoSize = True, .Font = Theme.BodyFont, .ForeColor = Theme.Ink,
            .MaximumSize = New Size(460, 0), .Margin = New Padding(0, 4, 0, 0)
        }
        content.Controls.Add(messageLabel, 1, 0)
        Body.Controls.Add(content)

        ' Footer buttons
        Dim btns As New List(Of ModernButton)
        ' Buttons are added with the negative one first, and CancelButton is always the first one
        ' added. Escape therefore gives No for YesNo, Cancel for the Cancel variants and OK
        ' otherwise. Any other MessageBoxButtons value falls back to OK alone.
        Select Case buttons
            Case MessageBoxButtons.YesNo
                btns.Add(AddButton(Lang.Tr("No"), DialogResult.No))
                btns.Add(AddButton(Lang.Tr("Yes"), DialogResult.Yes))
                CancelButton = btns(0)
            Case MessageBoxButtons.YesNoCancel
                btns.Add(AddButton(Lang.Tr("Cancel"), DialogResult.Cancel))
                btns.Add(AddButton(Lang.Tr("No"), DialogResult.No))
                btns.Add(AddButton(Lang.Tr("Yes"), DialogResult.Yes))
                CancelButton = btns(0)
            Case MessageBoxButtons.OKCancel
                btns.Add(AddButton(Lang.Tr("Cancel"), DialogResult.Cancel))
                btns.Add(AddButton(Lang.Tr("OK"), DialogResult.OK))
                CancelButton = btns(0)
            Case Else
                btns.Add(AddButton(Lang.Tr("OK"), DialogResult.OK))
                CancelButton = btns(0)
        End Select
        ' After reversing, index 0 is Yes or OK. For example, YesNoCancel with Button2 gives index
        ' 1, so No becomes the primary button.
        btns.Reverse()

        Dim defaultIndex As Integer = 0
        If defaultButton = MessageBoxDefaultButton.Button2 Then defaultIndex = 1
        If defaultButton = MessageBoxDefaultButton.Button3 Then defaultIndex = 2
        ' Clamps the index to the available buttons: OK alone with Button3 gives Min(2, 0) = 0.
        defaultIndex = Math.Min(defaultIndex, btns.Count - 1)
        For i As Integer = 0 To btns.Count - 1
            btns(i).Kind = If(i = defaultIndex, ButtonKind.Primary, ButtonKind.Secondary)
        Next
        AcceptButton = btns(defaultIndex)
        ActiveControl = btns(defaultIndex)

        Dim dialogWidth As Integer = 560
        ' The content is measured at 560 − 52 = 508 pixels wide. The height is that plus 40 of
        ' padding, the footer height and 8, but never less than 150.
        Dim contentHeight As Integer =
            content.GetPreferredSize(New Size(dialogWidth - Body.Padding.Horizontal, 0)).Height
        ClientSize = New Size(dialogWidth, Math.Max(150, contentHeight + Body.Padding.Vertical + Footer.Height + 8))
    End Sub

    Private Function AddButton(buttonText As String, result As DialogResult) As ModernButton
        ' Every button starts as Secondary, and the constructor later promotes the default one.
        ' Setting DialogResult makes a click close the modal dialog with that result.
        Dim b As ModernButton = AddFooterButton(buttonText, ButtonKind.Secondary, "")
        b.MinimumSize = New Size(88, 0)
        b.DialogResult = result
        Return b
    End Function

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Ctrl+C copies the caption, a blank line and the message. Clipboard errors are swallowed,
        ' and the key counts as handled either way, before any child control sees it.
        If keyData = (Keys.Control Or Keys.C) Then
            Try
                Clipboard.SetText(Text & Environment.NewLine & Environment.NewLine & _message)
            Catch
            End Try
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
