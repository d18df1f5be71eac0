' Holds the application's colour palettes, fonts, icon glyphs and the helpers that paint or style
' WinForms controls from them. Current resolves to the palette pushed by UsePalette if one is
' open, and otherwise to the scheme chosen with SetScheme. Every colour property, the MenuColours
' table and the Style helpers read through Current at the moment they run. StyleGrid,
' StyleStandardControls, MakeLabel and the like copy colours into control properties once, so
' after SetScheme they must be run again for existing controls to change. MenuColours is queried
' afresh whenever the renderer asks, so menus follow the live palette.
Option Strict On
Option Explicit On

Imports System.Drawing.Text

''' <summary>
''' As a Module, every member is shared, so the chosen scheme and the override are process-wide
''' state seen by every form at once.
''' </summary>
Public Module Theme

    ' ---------------------------------------------------------------
    ' Active palette. SetScheme switches the whole palette live;
    ' UsePalette overrides it until the returned scope is disposed.
    ' Every colour accessor reads Current.
    ' ---------------------------------------------------------------
    Private _override As Palette

    ''' <summary>
    ''' The default palette, because _scheme starts here, and also the fallback PaletteFor returns
    ''' for any scheme it does not match.
    ''' </summary>
    Public ReadOnly Light As New Palette With {
        .Scheme = ColourScheme.Light, .IsDark = False,
        .Primary = Color.FromArgb(9, 85, 149),
        .PrimaryHover = Color.FromArgb(14, 103, 178),
        .PrimaryPressed = Color.FromArgb(7, 70, 124),
        .PrimarySoft = Color.FromArgb(220, 233, 246),
        .PrimaryDisabled = Color.FromArgb(160, 180, 200),
        .HeaderBack = Color.FromArgb(9, 85, 149),
        .NavBack = Color.FromArgb(12, 46, 82),
        .NavFore = Color.White,
        .NavMuted = Color.FromArgb(165, 189, 214),
        .NavSelected = Color.FromArgb(9, 85, 149),
        .TopBack = Color.White,
        .TopFore = Color.FromArgb(27, 39, 51),
        .Ink = Color.FromArgb(27, 39, 51),
        .Muted = Color.FromArgb(91, 107, 123),
        .Faint = Color.FromArgb(140, 152, 165),
        .Border = Color.FromArgb(213, 221, 229),
        .GridLine = Color.FromArgb(232, 237, 242),
        .Canvas = Color.FromArgb(238, 242, 246),
        .Surface = Color.White,
        .SurfaceAlt = Color.FromArgb(246, 248, 250),
        .Pressed = Color.FromArgb(226, 232, 238),
        .InputBack = Color.White,
        .Link = Color.FromArgb(9, 85, 149),
        .Danger = Color.FromArgb(180, 35, 24),
        .DangerSoft = Color.FromArgb(253, 236, 234),
        .DangerEdge = Color.FromArgb(240, 190, 185),
        .Success = Color.FromArgb(22, 128, 61),
        .SuccessSoft = Color.FromArgb(222, 243, 229),
        .Warning = Color.FromArgb(176, 106, 0),
        .WarningSoft = Color.FromArgb(253, 240, 214),
        .Disabled = Color.FromArgb(160, 170, 180)}

    ''' <summary>
    ''' The only palette with IsDark set, which is what turns on flat combo boxes in
    ''' StyleStandardControls and the dark title bar in ApplyTitleBar.
    ''' </summary>
    Public ReadOnly Dark As New Palette With {
        .Scheme = ColourScheme.Dark, .IsDark = True,
        .Primary = Color.FromArgb(38, 120, 204),
        .PrimaryHover = Color.FromArgb(56, 138, 222),
        .PrimaryPressed = Color.FromArgb(28, 98, 170),
        .PrimarySoft = Color.FromArgb(36, 62, 92),
        .PrimaryDisabled = Color.FromArgb(58, 72, 88),
        .HeaderBack = Color.FromArgb(18, 21, 25),
        .NavBack = Color.FromArgb(17, 19, 22),
        .NavFore = Color.FromArgb(232, 234, 237),
        .NavMuted = Color.FromArgb(130, 140, 150),
        .NavSelected = Color.FromArgb(40, 70, 104),
        .TopBack = Color.FromArgb(28, 31, 35),
        .TopFore = Color.FromArgb(232, 234, 237),
        .Ink = Color.FromArgb(230, 234, 239),
        .Muted = Color.FromArgb(152, 162, 174),
        .Faint = Color.FromArgb(110, 120, 132),
        .Border = Color.FromArgb(62, 68, 76),
        .GridLine = Color.FromArgb(48, 53, 60),
        .Canvas = Color.FromArgb(24, 27, 31),
        .Surface = Color.FromArgb(34, 38, 43),
        .SurfaceAlt = Color.FromArgb(42, 47, 53),
        .Pressed = Color.FromArgb(56, 62, 70),
        .InputBack = Color.FromArgb(28, 31, 36),
        .Link = Color.FromArgb(110, 170, 240),
        .Danger = Color.FromArgb(240, 110, 100),
        .DangerSoft = Color.FromArgb(70, 36, 36),
        .DangerEdge = Color.FromArgb(120, 60, 58),
        .Success = Color.FromArgb(90, 196, 120),
        .SuccessSoft = Color.FromArgb(30, 60, 40),
        .Warning = Color.FromArgb(232, 170, 70),
        .WarningSoft = Color.FromArgb(68, 54, 28),
        .Disabled = Color.FromArgb(96, 104, 114)}

    ''' <summary>
    ''' A light variant (IsDark False), so title bars stay light and combo boxes keep their existing
    ''' FlatStyle under it.
    ''' </summary>
    Public ReadOnly Blue As New Palette With {
        .Scheme = ColourScheme.Blue, .IsDark = False,
        .Primary = Color.FromArgb(0, 92, 175),
        .PrimaryHover = Color.FromArgb(16, 110, 196),
        .PrimaryPressed = Color.FromArgb(0, 74, 145),
        .PrimarySoft = Color.FromArgb(197, 222, 247),
        .PrimaryDisabled = Color.FromArgb(150, 178, 210),
        .HeaderBack = Color.FromArgb(10, 46, 92),
        .NavBack = Color.FromArgb(31, 78, 121),
        .NavFore = Color.White,
        .NavMuted = Color.FromArgb(190, 210, 230),
        .NavSelected = Color.FromArgb(91, 128, 168),
        .TopBack = Color.FromArgb(153, 180, 209),
        .TopFore = Color.FromArgb(16, 33, 54),
        .Ink = Color.FromArgb(14, 36, 62),
        .Muted = Color.FromArgb(70, 98, 130),
        .Faint = Color.FromArgb(124, 148, 176),
        .Border = Color.FromArgb(176, 202, 230),
        .GridLine = Color.FromArgb(214, 229, 244),
        .Canvas = Color.FromArgb(204, 223, 243),
        .Surface = Color.FromArgb(240, 246, 253),
        .SurfaceAlt = Color.FromArgb(226, 237, 250),
        .Pressed = Color.FromArgb(206, 224, 244),
        .InputBack = Color.White,
        .Link = Color.FromArgb(0, 92, 175),
        .Danger = Color.FromArgb(180, 35, 24),
        .DangerSoft = Color.FromArgb(253, 236, 234),
        .DangerEdge = Color.FromArgb(240, 190, 185),
        .Success = Color.FromArgb(22, 128, 61),
        .SuccessSoft = Color.FromArgb(222, 243, 229),
        .Warning = Color.FromArgb(176, 106, 0),
        .WarningSoft = Color.FromArgb(253, 240, 214),
        .Disabled = Color.FromArgb(150, 166, 184)}

    ''' <summary>
    ''' SetScheme replaces only this field and never _override, so a scheme change made while a
    ''' UsePalette scope is open stays invisible until that scope is disposed.
    ''' </summary>
    Private _scheme As Palette = Light

    Public ReadOnly Property Current As Palette
        Get
            ' A non-Nothing override wins; passing Nothing to UsePalette therefore falls back to
            ' the scheme palette for that scope.
            Return If(_override, _scheme)
        End Get
    End Property

    Public Function PaletteFor(ByVal scheme As ColourScheme) As Palette
        ' Any value other than Dark or Blue lands in Case Else, including an integer cast to
        ' ColourScheme that names no member, and yields Light.
        Select Case scheme
            Case ColourScheme.Dark
                Return Dark
            Case ColourScheme.Blue
                Return Blue
            Case Else
                Return Light
        End Select
    End Function

    Public Sub SetScheme(ByVal scheme As ColourScheme)
        _scheme = PaletteFor(scheme)
    End Sub

    ''' <summary>
    ''' The scope remembers the override that was active before it, so scopes nest. Inside Using
    ''' UsePalette(Blue) and then Using UsePalette(Dark), Current is Dark; after the inner one is
    ''' disposed it is Blue; after the outer one, the scheme palette. Restoration is by saved value,
    ''' so scopes have to be disposed innermost first for each level to come back correctly.
    ''' </summary>
    Public Function UsePalette(ByVal p As Palette) As IDisposable
        Dim previous As Palette = _override
        _override = p
        Return New PaletteScope(previous)
    End Function

    ''' <summary>
    ''' The disposable handle UsePalette returns; it owns only the override value to put back.
    ''' </summary>
    Private NotInheritable Class PaletteScope
        Implements IDisposable
        Private ReadOnly _previous As Palette
        Private _done As Boolean

        Public Sub New(ByVal previous As Palette)
            _previous = previous
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The _done flag makes a second Dispose a no-op, so it cannot write _previous back
            ' over an override that a later scope has set since.
            If _done Then Return
            _done = True
            _override = _previous
        End Sub
    End Class


    ' --- resolved colour roles -------------------------------------
    ' The current palette's named colours, for the hand-painted
    ' drawing code.
    Public ReadOnly Property Primary As Color
        Get
            ' These accessors read Current on every call rather than caching, so a value fetched
            ' once and kept in a field stops tracking SetScheme and UsePalette.
            Return Current.Primary
        End Get
    End Property

    Public ReadOnly Property PrimaryHover As Color
        Get
            Return Current.PrimaryHover
        End Get
    End Property

    Public ReadOnly Property PrimaryPressed As Color
        Get
            Return Current.PrimaryPressed
        End Get
    End Property

    Public ReadOnly Property PrimarySoft As Color
        Get
            Return Current.PrimarySoft
        End Get
    End Property

    Public ReadOnly Property OnPrimary As Color
        Get
            ' OnPrimary is not among the values set in the palette initialisers above, so what it
            ' returns comes from Palette itself.
            Return Current.OnPrimary
        End Get
    End Property

    Public ReadOnly Property HeaderBack As Color
        Get
            Return Current.HeaderBack
        End Get
    End Property

    Public ReadOnly Property HeaderFore As Color
        Get
            ' HeaderFore, like OnPrimary, is not set in the initialisers and is supplied by
            ' Palette.
            Return Current.HeaderFore
        End Get
    End Property

    Public ReadOnly Property Ink As Color
        Get
            Return Current.Ink
        End Get
    End Property

    Public ReadOnly Property Muted As Color
        Get
            Return Current.Muted
        End Get
    End Property

    Public ReadOnly Property Faint As Color
        Get
            Return Current.Faint
        End Get
    End Property

    Public ReadOnly Property Border As Color
        Get
            Return Current.Border
        End Get
    End Property

    Public ReadOnly Property GridLine As Color
        Get
            Return Current.GridLine
        End Get
    End Property

    Public ReadOnly Property Canvas As Color
        Get
            Return Current.Canvas
        End Get
    End Property

    Public ReadOnly Property Surface As Color
        Get
            Return Current.Surface
        End Get
    End Property

    Public ReadOnly Property SurfaceAlt As Color
        Get
            Return Current.SurfaceAlt
        End Get
    End Property

    Public ReadOnly Property Pressed As Color
        Get
            Return Current.Pressed
        End Get
    End Property

    Public ReadOnly Property InputBack As Color
        Get
            Return Current.InputBack
        End Get
    End Property

    Public ReadOnly Property LinkColour As Color
        Get
            ' This exposes the palette's Link entry under the name LinkColour;
            ' StyleStandardControls uses it for all three LinkLabel states.
            Return Current.Link
        End Get
    End Property

    Public ReadOnly Property Danger As Color
        Get
            Return Current.Danger
        End Get
    End Property

    Public ReadOnly Property DangerSoft As Color
        Get
            Return Current.DangerSoft
        End Get
    End Property

    Public ReadOnly Property Success As Color
        Get
            Return Current.Success
        End Get
    End Property

    Public ReadOnly Property Warning As Color
        Get
            Return Current.Warning
        End Get
    End Property

    Public ReadOnly Property Disabled As Color
        Get
            Return Current.Disabled
        End Get
    End Property


    ' --- type --------------------------------------------------------
    Public ReadOnly BodyFont As New Font("Segoe UI", 9.75F)
    ''' <summary>
    ''' The fonts are single shared instances created once for the whole process. Every control
    ''' assigned one holds the same object, so no caller may dispose them.
    ''' </summary>
    Public ReadOnly StrongFont As New Font("Segoe UI Semibold", 9.75F)
    Public ReadOnly SmallFont As New Font("Segoe UI", 8.75F)
    Public ReadOnly SectionFont As New Font("Segoe UI Semibold", 11.5F)
    Public ReadOnly TitleFont As New Font("Segoe UI Semibold", 16.0F)

    ' Segoe MDL2 Assets, the Windows icon font; Nothing where absent.
    Public ReadOnly IconFont As Font = CreateIconFont(10.5F)

    ''' <summary>
    ''' The installed families are scanned first because the Font constructor does not fail on an
    ''' unknown family name; it silently substitutes a default font instead. Matching requires the
    ''' exact name string. When the family is absent the function returns Nothing, so IconFont can
    ''' be Nothing and drawing code must check it before use. Using disposes the collection even on
    ''' the early Return.
    ''' </summary>
    Private Function CreateIconFont(ByVal size As Single) As Font
        Using fonts As New Drawing.Text.InstalledFontCollection()
            For Each f As FontFamily In fonts.Families
                If f.Name = "Segoe MDL2 Assets" Then
                    Return New Font("Segoe MDL2 Assets", size)
                End If
            Next
        End Using
        Return Nothing
    End Function

    ' --- the Segoe MDL2 glyphs the software draws with -------------
    ' Named code points, so the rest of the code never carries a raw
    ' character.
    Public Const IconAdd As String = ChrW(&HE710)
    ''' <summary>
    ''' These glyphs only look as their names suggest when drawn with IconFont. In any other font
    ''' they show whatever that font maps to those code points.
    ''' </summary>
    Public Const IconEdit As String = ChrW(&HE70F)
    Public Const IconPlay As String = ChrW(&HE768)
    Public Const IconDelete As String = ChrW(&HE74D)
    Public Const IconPrint As String = ChrW(&HE749)
    Public Const IconExport As String = ChrW(&HE896)
    Public Const IconSettings As String = ChrW(&HE713)
    Public Const IconHelp As String = ChrW(&HE897)
    Public Const IconMore As String = ChrW(&HE712)
    Public Const IconSearch As String = ChrW(&HE721)
    Public Const IconBack As String = ChrW(&HE72B)
    Public Const IconForward As String = ChrW(&HE72A)
    Public Const IconAccept As String = ChrW(&HE73E)
    Public Const IconRuler As String = ChrW(&HED5E)
    Public Const IconNotes As String = ChrW(&HE70B)
    Public Const IconSave As String = ChrW(&HE74E)
    Public Const IconCancel As String = ChrW(&HE711)
    Public Const IconCopy As String = ChrW(&HE8C8)
    Public Const IconRefresh As String = ChrW(&HE72C)
    Public Const IconInfo As String = ChrW(&HE946)
    Public Const IconPreview As String = ChrW(&HE8FF)
    Public Const IconMonitor As String = ChrW(&HE7F4)
    Public Const IconColour As String = ChrW(&HE790)
    Public Const IconLibrary As String = ChrW(&HE8F1)
    Public Const IconPermissions As String = ChrW(&HE8D7)
    Public Const IconFolder As String = ChrW(&HE8B7)
    Public Const IconOpen As String = ChrW(&HE8E5)
    Public Const IconVideo As String = ChrW(&HE714)
    Public Const IconHome As String = ChrW(&HE80F)
    Public Const IconUp As String = ChrW(&HE70E)
    Public Const IconDown As String = ChrW(&HE70D)
    Public Const IconLock As String = ChrW(&HE72E)
    Public Const IconPeople As String = ChrW(&HE716)
    Public Const IconPerson As String = ChrW(&HE77B)
    Public Const IconGrid As String = ChrW(&HE80A)
    Public Const IconDatabase As String = ChrW(&HE1D3)


    ' --- DWM: native (dark) title bars -----------------------------
    Private Declare Function DwmSetWindowAttribute Lib "dwmapi.dll" (
        ByVal hwnd As IntPtr, ByVal attr As Integer,
        ByRef value As Integer, ByVal size As Integer) As Integer

    ' --- shapes -----------------------------------------------------
    ' Small factories for the recurring soft shapes, so control code
    ' doesn't repeat GraphicsPath plumbing.

    ' A rounded rectangle as a path, for FillPath/DrawPath.
    Public Function RoundedRect(ByVal r As RectangleF,
                                ByVal radius As Single) As Drawing2D.GraphicsPath
        Dim p As New Drawing2D.GraphicsPath
        ' A zero or negative radius gives a plain rectangle, so callers can pass 0 to switch
        ' rounding off.
        If radius <= 0 Then
            p.AddRectangle(r)
            Return p
        End If

        ' d is the side of each corner arc's bounding square. For a 100×40 rectangle at (0,0) with
        ' radius 8, d is 16 and the four arcs sit in 16×16 boxes at (0,0), (84,0), (84,24) and
        ' (0,24). They run clockwise from 180° in 90° sweeps. GraphicsPath joins consecutive arcs
        ' with straight edges, and CloseFigure adds the final left edge.
        Dim d As Single = radius * 2
        p.AddArc(r.X, r.Y, d, d, 180, 90)
        p.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        p.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        p.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        p.CloseFigure()
        ' The caller owns the returned path and must dispose it.
        Return p
    End Function

    ' --- the app's own icon mark ------------------------------------
    ' A pale disc with a ringed blue cap, and a yellow lens strip with
    ' tick marks underneath, drawn anti-aliased.
    Public Sub DrawToolMark(ByVal g As Graphics, ByVal centre As PointF,
                            ByVal radius As Single, ByVal line As Color)
        ' The smoothing mode is set on the caller's Graphics and not restored, so later drawing on
        ' g stays anti-aliased.
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' All geometry scales from r, and pen widths scale too but are floored at 1. At radius 16
        ' the outer ring is 2 wide and the inner ring is max(1, 1.14) = 1.14. At radius 8 both are
        ' 1.
        Dim r As Single = radius
        Using disc As New SolidBrush(Color.FromArgb(236, 242, 248)),
              cap As New SolidBrush(Color.FromArgb(196, 236, 248)),
              baseCap As New SolidBrush(Color.FromArgb(22, 63, 110)),
              button As New SolidBrush(Color.FromArgb(79, 160, 214)),
              ring As New Pen(line, Math.Max(1.0F, r / 8)),
              centreRing As New Pen(Color.FromArgb(22, 63, 110), Math.Max(1.0F, r / 14))

            ' Layers are painted back to front: the pale disc, the cap, its ring, the button, the
            ' dark centre, and the outer ring last, so the ring overlays the disc's edge.
            g.FillEllipse(disc, centre.X - r, centre.Y - r, r * 2, r * 2)
            ' The cap's centre is raised by 12% of the radius, leaving room for the lens strip
            ' below. At r = 20, cy is centre.Y − 2.4 and the cap is 28.8 across.
            Dim cy As Single = centre.Y - r * 0.12F
            g.FillEllipse(cap, centre.X - r * 0.72F, cy - r * 0.72F,
                          r * 1.44F, r * 1.44F)
            g.DrawEllipse(centreRing, centre.X - r * 0.72F, cy - r * 0.72F,
                          r * 1.44F, r * 1.44F)
            g.FillEllipse(button, centre.X - r * 0.52F, cy - r * 0.52F,
                          r * 1.04F, r * 1.04F)
            g.FillEllipse(baseCap, centre.X - r * 0.22F, cy - r * 0.22F,
                          r * 0.44F, r * 0.44F)
            g.DrawEllipse(ring, centre.X - r, centre.Y - r, r * 2, r * 2)

            ' The contact lens strip under the cap, always yellow.
            Dim lens As New RectangleF(centre.X - r * 0.82F,
                                       centre.Y + r * 0.42F, r * 1.64F, r * 0.32F)
            ' The dark brush is painted first over the strip grown by max(1, r/14) on each side.
            ' The yellow fill then covers the middle, leaving only that margin as a border; at r =
            ' 28 the border is 2 wide.
            g.FillRectangle(baseCap,
                            RectangleF.Inflate(lens, Math.Max(1.0F, r / 14),
                                               Math.Max(1.0F, r / 14)))
            Using lensFill As New SolidBrush(Color.FromArgb(246, 200, 76))
                g.FillRectangle(lensFill, lens)
            End Using
            ' i from 1 to 7 places ticks at each eighth of the strip's width, leaving both ends
            ' bare. Even i gives long ticks at 60% of the height, odd i short ones at 35%. At r =
            ' 20 the strip is 32.8 wide, so ticks fall every 4.1, with long ones at i = 2, 4 and
            ' 6.
            For i As Integer = 1 To 7
                Dim x As Single = lens.X + (lens.Width * i / 8)
                g.DrawLine(centreRing, x, lens.Y, x,
                           lens.Y + lens.Height * If(i Mod 2 = 0,
                               0.6F, 0.35F))
            Next
        End Using
    End Sub

    ' --- form field labels -------------------------------------------
    ' A caption label; a muted one uses the smaller font and the
    ' muted colour.
    Public Function MakeLabel(ByVal text As String,
                              Optional ByVal muted As Boolean = False) As Label
        ' The colour is copied from Current when the label is made, so the label keeps it after a
        ' later scheme change unless it is recoloured.
        Return New Label With {
            .Text = text, .AutoSize = True,
            .Font = If(muted, SmallFont, BodyFont),
            .ForeColor = If(muted, Theme.Muted, Theme.Ink),
            .Margin = New Padding(0, 0, 0, 4)}
    End Function

    ' A heading inside a tab, in the section font.
    Public Function MakeSectionLabel(ByVal text As String) As Label
        ' The extra space above and below the heading separates it from the fields around it.
        Return New Label With {
            .Text = text, .AutoSize = True,
            .Font = SectionFont, .ForeColor = Theme.Ink,
            .Margin = New Padding(0, 6, 0, 10)}
    End Function

    ' --- data grid ---------------------------------------------------
    ' A quiet, read-only list: plain header, horizontal lines only,
    ' airy rows, whole-row selection.
    Public Sub StyleGrid(ByVal grid As DataGridView)
        ' Every colour here is copied from the palette at call time, so a grid must be styled
        ' again after SetScheme to follow the new scheme.
        grid.BackgroundColor = Surface
        grid.BorderStyle = BorderStyle.None
        grid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        grid.GridColor = GridLine
        grid.RowHeadersVisible = False
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.AllowUserToResizeRows = False
        grid.ReadOnly = True
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Fill stretches the columns across the grid's width, so no horizontal scroll appears
        ' while the columns fit.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.ColumnHeadersHeightSizeMode =
            DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grid.ColumnHeadersHeight = 34
        grid.ColumnHeadersBorderStyle =
            DataGridViewHeaderBorderStyle.None
        ' With header visual styles on, the system theme draws the headers and ignores the header
        ' cell style set below, so this must stay False for those colours to show.
        grid.EnableHeadersVisualStyles = False

        With grid
            .ColumnHeadersDefaultCellStyle.BackColor = Theme.Surface
            .ColumnHeadersDefaultCellStyle.ForeColor = Theme.Muted
            .ColumnHeadersDefaultCellStyle.Font = Theme.SmallFont
            ' Setting the header's selection colours to its normal ones keeps the header looking
            ' the same when it would otherwise show a highlight.
            .ColumnHeadersDefaultCellStyle.SelectionBackColor = Theme.Surface
            .ColumnHeadersDefaultCellStyle.Padding = New Padding(8, 0, 0, 0)

            .DefaultCellStyle.Font = Theme.BodyFont
            .DefaultCellStyle.ForeColor = Theme.Ink
            .DefaultCellStyle.BackColor = Theme.Surface
            ' Selected rows get the soft primary tint with ordinary ink text rather than the
            ' system highlight pair, so the selection stays readable in every palette.
            .DefaultCellStyle.SelectionBackColor = Theme.PrimarySoft
            .DefaultCellStyle.SelectionForeColor = Theme.Ink
            .ColumnHeadersDefaultCellStyle.SelectionForeColor = Theme.Muted
            .DefaultCellStyle.Padding = New Padding(8, 0, 4, 0)
            ' RowTemplate affects only rows created afterwards; rows already in the grid keep
            ' their height.
            .RowTemplate.Height = 36
        End With
    End Sub

    ' Menus in the palette's colours through a square-edged
    ' professional renderer. Applied to every strip, menu bar and
    ' context menu alike, drop-downs included.
    Public Sub StyleMenu(ByVal menu As ToolStrip)
        ' Because MenuColours reads Theme whenever the renderer queries it, highlights and borders
        ' follow later scheme changes without restyling. The BackColor and ForeColor set here are
        ' fixed at call time.
        Dim renderer As New ToolStripProfessionalRenderer(New MenuColours)
        renderer.RoundedEdges = False
        menu.Renderer = renderer
        menu.BackColor = Surface
        menu.ForeColor = Ink
        ' Only the strip's direct items are walked here; StyleMenuItem handles each item's own
        ' drop-down.
        For Each item As ToolStripItem In menu.Items
            StyleMenuItem(item)
        Next
    End Sub

    Private Sub StyleMenuItem(ByVal item As ToolStripItem)
        item.ForeColor = Ink
        Dim dd As ToolStripDropDownItem = TryCast(item, ToolStripDropDownItem)
        If dd Is Nothing Then Return
        ' A ToolStripDropDown has its own Renderer, separate from its owner strip's, so it needs
        ' its own renderer for the menu colours to apply there too.
        Dim dropDownRenderer As New ToolStripProfessionalRenderer(New MenuColours)
        dropDownRenderer.RoundedEdges = False
        dd.DropDown.Renderer = dropDownRenderer
        dd.DropDown.BackColor = Surface
        dd.DropDown.ForeColor = Ink
        ' The handler sets Ink on the children each time the drop-down opens. Children added after
        ' styling, and Ink after a scheme change, are therefore picked up at that moment.
        AddHandler dd.DropDownOpening, Sub()
                                           For Each child As ToolStripItem In dd.DropDownItems
                                               child.ForeColor = Ink
                                           Next
                                       End Sub
    End Sub

    ''' <summary>
    ''' Only the entries overridden here follow the palette; every other colour the professional
    ''' renderer asks for keeps the base table's values. Each override reads Theme at the moment it
    ''' is queried.
    ''' </summary>
    Private NotInheritable Class MenuColours
        Inherits ProfessionalColorTable

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return Theme.Surface
            End Get
        End Property


        ''' <summary>
        ''' Setting the begin, middle and end of the image margin to the same colour turns its
        ''' gradient into a flat fill.
        ''' </summary>
        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return Theme.Surface
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return Theme.Surface
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return Theme.Surface
            End Get
        End Property

        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return Theme.Border
            End Get
        End Property

        ''' <summary>
        ''' The item border matches the selection fill, so a highlighted item shows as a flat tint
        ''' with no distinct outline.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return Theme.PrimarySoft
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return Theme.PrimarySoft
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return Theme.PrimarySoft
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return Theme.PrimarySoft
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return Theme.PrimarySoft
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return Theme.PrimarySoft
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return Theme.Border
            End Get
        End Property

        ''' <summary>
        ''' With the light half of the separator equal to the background, only the Border-coloured
        ''' line is visible.
        ''' </summary>
        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return Theme.Surface
            End Get
        End Property


        ' Checked items: the soft primary behind the check mark.
        Public Overrides ReadOnly Property CheckBackground As Color
            Get
                Return Theme.PrimarySoft
            End Get
        End Property

        Public Overrides ReadOnly Property CheckSelectedBackground As Color
            Get
                Return Theme.PrimarySoft
            End Get
        End Property

        Public Overrides ReadOnly Property CheckPressedBackground As Color
            Get
                Return Theme.PrimarySoft
            End Get
        End Property

    End Class


    ' --- standard widgets ---------------------------------------------
    ' The system-drawn standard widgets (CheckBox, RadioButton,
    ' ComboBox, TreeView, TextBox, LinkLabel) are coloured here from
    ' the current palette, with their context menus, through the
    ' whole control tree.
    Public Sub StyleStandardControls(ByVal root As Control)
        ' Only the descendants of root are styled, not root itself. The ElseIf chain applies the
        ' first type that matches; a control matching none of them still gets its context menu
        ' styled and its children visited.
        For Each c As Control In root.Controls
            If TypeOf c Is CheckBox OrElse TypeOf c Is RadioButton Then
                c.ForeColor = Ink
            ElseIf TypeOf c Is ComboBox Then
                Dim combo As ComboBox = CType(c, ComboBox)
                combo.BackColor = InputBack
                combo.ForeColor = Ink
                ' The flat style is set only for dark palettes; this method never changes it back
                ' when a light palette is active.
                If Current.IsDark Then
                    combo.FlatStyle = FlatStyle.Flat
                End If
            ElseIf TypeOf c Is TreeView Then
                c.BackColor = Surface
                c.ForeColor = Ink
            ElseIf TypeOf c Is TextBox AndAlso TypeOf c.Parent IsNot TextField Then
                c.BackColor = Surface
                c.ForeColor = Ink
            ElseIf TypeOf c Is LinkLabel Then
                Dim link As LinkLabel = CType(c, LinkLabel)
                link.LinkColor = LinkColour
                link.ActiveLinkColor = LinkColour
                link.VisitedLinkColor = LinkColour
            End If
            ' This runs for every control, matched or not, so context menus anywhere in the tree
            ' get the menu renderer.
            If c.ContextMenuStrip IsNot Nothing Then
                StyleMenu(c.ContextMenuStrip)
            End If
            If c.HasChildren Then StyleStandardControls(c)
        Next
    End Sub

    ' The nearest ancestor's opaque background; Surface when there
    ' is none.
    Public Function BackgroundBehind(ByVal c As Control) As Color
        ' The search starts at the parent, not at c. Any alpha below 255 is skipped, so a
        ' Transparent or semi-transparent panel sitting on an opaque card yields the card's
        ' colour. If no opaque ancestor exists, Surface is returned.
        Dim p As Control = c.Parent
        While p IsNot Nothing
            If p.BackColor.A = 255 Then Return p.BackColor
            p = p.Parent
        End While
        Return Surface
    End Function

    ' Hands the palette to every owner-drawn button and card in the
    ' subtree.
    Public Sub FixPalette(ByVal root As Control, ByVal p As Palette)
        ' The same palette instance is handed to every ModernButton and Card below root, not to
        ' root itself. The recursion also walks inside those buttons and cards, so nested ones
        ' receive it too.
        For Each c As Control In root.Controls
            If TypeOf c Is ModernButton Then
                CType(c, ModernButton).FixedPalette = p
            End If
            If TypeOf c Is Card Then
                CType(c, Card).FixedPalette = p
            End If
            If c.HasChildren Then FixPalette(c, p)
        Next
    End Sub


    ' --- the title bar ----------------------------------------------
    ' The OS title bar follows the palette: dark with a dark scheme.
    ' Attribute 20 is tried first, 19 where that fails.
    Public Sub ApplyTitleBar(ByVal form As Form)
        ' Without a window handle there is nothing to set, so this returns early. It has to be
        ' called again once the form's handle exists.
        If Not form.IsHandleCreated Then Return
        Try
            ' The flag goes both ways: a light palette sends 0, turning a dark title bar off
            ' again. It is a 4-byte Integer passed by reference, matching the size argument of 4.
            Dim dark As Integer = If(Current.IsDark, 1, 0)
            ' A nonzero result is a failure code, which is the case in which the second attribute
            ' is tried.
            If DwmSetWindowAttribute(form.Handle, 20, dark, 4) <> 0 Then
                DwmSetWindowAttribute(form.Handle, 19, dark, 4)
            End If
        Catch
        End Try
    End Sub

End Module
