''' <summary>
''' The base of every page the main window shows in its host: a heading with the page's title,
''' a muted line beneath it and its buttons at the right, above the content area the page fills.
''' </summary>
Public Class PageBase
    Inherits UserControl

    Private ReadOnly _header As New Panel
    Private ReadOnly _title As New Label
    Private ReadOnly _subtitle As New Label
    Private ReadOnly _buttons As New FlowLayoutPanel
    Private _helpTopic As String = ""

    ''' <summary>The panel below the header that the page adds its body to.</summary>
    Public ReadOnly Property Content As New Panel

    ''' <summary>Set by the main window once the page has been scaled to the screen.</summary>
    Public Property Scaled As Boolean

    Public Sub New()
        Dock = DockStyle.Fill
        ' A page is built before it is docked in the host, so it starts at a window's size: laid
        ' out any smaller, the header and the bars at the bottom leave its scrolling areas no room.
        Size = New Size(1000, 700)
        BackColor = Theme.Canvas
        Padding = New Padding(24, 14, 24, 12)

        _title.AutoSize = True
        _title.Font = Theme.TitleFont
        _title.ForeColor = Theme.Ink
        _title.Location = New Point(0, 6)
        _subtitle.AutoSize = True
        _subtitle.Font = Theme.BodyFont
        _subtitle.ForeColor = Theme.Muted
        _subtitle.Location = New Point(2, 42)

        ' The buttons sit at the right, side by side in the order they are added.
        _buttons.Dock = DockStyle.Right
        _buttons.AutoSize = True
        _buttons.AutoSizeMode = AutoSizeMode.GrowAndShrink
        _buttons.WrapContents = False
        _buttons.Padding = New Padding(0, 14, 0, 0)

        _header.Dock = DockStyle.Top
        _header.Height = 76
        _header.Controls.Add(_buttons)
        _header.Controls.Add(_title)
        _header.Controls.Add(_subtitle)

        Content.Dock = DockStyle.Fill
        ' Docked controls are laid out from the last one added, so the header takes the top.
        Controls.Add(Content)
        Controls.Add(_header)
    End Sub

    ''' <summary>The page heading.</summary>
    Public Property Title As String
        Get
            Return _title.Text
        End Get
        Set(value As String)
            _title.Text = value
        End Set
    End Property

    ''' <summary>The muted line beneath the heading.</summary>
    Public Property Subtitle As String
        Get
            Return _subtitle.Text
        End Get
        Set(value As String)
            _subtitle.Text = value
        End Set
    End Property

    ''' <summary>The page of help that belongs to this page. Where it is set, the header carries a
    ''' button that opens About the calculations.</summary>
    Public Property HelpTopic As String
        Get
            Return _helpTopic
        End Get
        Set(value As String)
            ' The button is added once, the first time a topic is set.
            If _helpTopic = "" AndAlso value <> "" Then
                Dim help = AddHeaderButton(Lang.Tr("About the calculations"), ButtonKind.Ghost, Theme.IconHelp)
                AddHandler help.Click, Sub() TryCast(FindForm(), MainForm)?.ShowCalculationsInfo()
            End If
            _helpTopic = value
        End Set
    End Property

    ''' <summary>Adds a button at the right of the header and returns it, so the page wires its
    ''' Click.</summary>
    Public Function AddHeaderButton(text As String, kind As ButtonKind, glyph As String) As ModernButton
        Dim button = ModernButton.Create(text, kind, glyph)
        button.Margin = New Padding(8, 0, 0, 0)
        _buttons.Controls.Add(button)
        Return button
    End Function

    ''' <summary>False where the page must not be left now, for example with unsaved changes.</summary>
    Public Overridable Function CanLeave() As Boolean
        Return True
    End Function

    ''' <summary>Called each time the main window brings the page on screen.</summary>
    Public Overridable Sub OnShownPage()
    End Sub

End Class
