''' <summary>
''' The About dialog: the splash art, the title, the version line, the credit and a link to
''' the website. The licence agreement is available from here too.
''' </summary>
Public Class AboutForm
    Inherits DialogBase

    Public Sub New()
        Me.SetTitle(Program.ProductTitle, Lang.Tr("Version {0}", UpdateService.CurrentVersionText))
        Me.ClientSize = New Size(580, 560)

        Dim rows As New TableLayoutPanel With {
            .ColumnCount = 1, .Dock = DockStyle.Top, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
        }
        rows.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        rows.Controls.Add(New SplashArtPanel() With {.Margin = New Padding(0, 4, 0, 16)})

        Dim website As New LinkLabel With {
            .Text = "www.fitting-vendor.example", .AutoSize = True,
            .LinkColor = Theme.LinkColour, .Margin = New Padding(0, 0, 0, 12)
        }
        AddHandler website.LinkClicked, Sub() Program.OpenUrl("https://www.fitting-vendor.example")
        rows.Controls.Add(website)

        Dim credit As Label = Theme.MakeLabel(Lang.Tr("Designed by the Association of Contact Lens Manufacturers."), True)
        credit.MaximumSize = New Size(500, 0)
        rows.Controls.Add(credit)

        Me.Body.Controls.Add(rows)

        Dim closeButton As ModernButton = Me.AddFooterButton(Lang.Tr("Close"), ButtonKind.Primary, "")
        closeButton.DialogResult = DialogResult.OK
        Me.AcceptButton = closeButton
        Me.CancelButton = closeButton

        Dim eula As ModernButton = Me.AddFooterButton(Lang.Tr("Licence agreement"), ButtonKind.Secondary, "")
        AddHandler eula.Click, Sub()
                                   Using dialog As New EulaForm()
                                       dialog.ShowDialog(Me)
                                   End Using
                               End Sub
    End Sub

End Class

''' <summary>The licence agreement (EULA.rtf) in a window themed to match the tool.</summary>
Public Class EulaForm
    Inherits DialogBase

    Public Sub New()
        Me.SetTitle(Lang.Tr("Licence agreement"), Program.ProductTitle)
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.MinimumSize = New Size(520, 420)
        Me.ClientSize = New Size(760, 680)

        ' The body is white with a margin, so the text sits on a proper white page.
        Dim page As New Panel With {
            .Dock = DockStyle.Fill, .BackColor = Color.White,
            .Padding = New Padding(20, 16, 8, 16)
        }
        Dim licence As New RichTextBox With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .BorderStyle = BorderStyle.None,
            .BackColor = Color.White, .ForeColor = Color.Black,
            .ScrollBars = RichTextBoxScrollBars.Vertical, .DetectUrls = True,
            .TabStop = False
        }
        Dim rtf As String = EulaForm.LoadEula()
        If rtf Is Nothing Then
            ' Should not happen, but a safety net: fall back to plain text.
            licence.Font = Theme.BodyFont
            licence.Text = Lang.Tr("The licence agreement could not be found.")
        Else
            Try
                licence.Rtf = rtf
            Catch ex As ArgumentException
                Log.Warn("Could not show EULA.rtf: " & ex.Message)
                licence.Font = Theme.BodyFont
                licence.Text = Lang.Tr("The licence agreement could not be found.")
            End Try
        End If
        AddHandler licence.LinkClicked, Sub(s, e) Program.OpenUrl(e.LinkText)
        page.Controls.Add(licence)
        Me.Body.Controls.Add(page)

        Dim closeButton As ModernButton = Me.AddFooterButton(Lang.Tr("Close"), ButtonKind.Primary, "")
        closeButton.DialogResult = DialogResult.OK
        Me.AcceptButton = closeButton
        Me.CancelButton = closeButton
    End Sub

    ''' <summary>The RTF text of the licence agreement from the embedded resource, or Nothing if
    ''' it cannot be read.</summary>
    Public Shared Function LoadEula() As String
        Using stream As System.IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("EULA.rtf")
            If stream Is Nothing Then Return Nothing
            Using reader As New System.IO.StreamReader(stream, System.Text.Encoding.GetEncoding(28591))
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

End Class
