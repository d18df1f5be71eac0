' Collects, for each eye, the soft toric lens being worn with its on-eye rotation and a spectacle
' over-refraction, plus one shared vertex distance, and shows the new lens that
' OverRefraction.Resolve derives from them. Every input box is listed in _order, and each box's
' ValueChanged runs Recalculate. Recalculate fills the result tiles, turns the lens view, caches
' each eye's result and writes the inputs back to Program.Settings. Bulk updates (loading, resets,
' taking values from the Fitting page) raise _loading, write with SetQuietly, lower the flag and
' then recalculate once. _order also sets the Tab cycle and the first focus, and the copy actions
' build a text summary from the cached results.
Imports System.Globalization

Public Class OverRefractionPage
    Inherits CardPage

    ''' <summary>
    ''' Every per-eye array has two slots: index 0 is the right eye and 1 is the left, matching the
    ''' labels in Tips and ResultsText.
    ''' </summary>
    Private ReadOnly _lSph(1) As StepValue
    Private ReadOnly _lCyl(1) As StepValue
    Private ReadOnly _lAxis(1) As StepValue
    Private ReadOnly _rotation(1) As StepValue
    Private ReadOnly _oSph(1) As StepValue
    Private ReadOnly _oCyl(1) As StepValue
    Private ReadOnly _oAxis(1) As StepValue
    ''' <summary>
    ''' One vertex distance serves both eyes' over-refractions.
    ''' </summary>
    Private ReadOnly _vd As StepValue

    Private ReadOnly _lensView(1) As LensOrientationView
    Private ReadOnly _nSph(1) As ValueTile
    Private ReadOnly _nCyl(1) As ValueTile
    Private ReadOnly _nAxis(1) As ValueTile
    Private ReadOnly _onEyeAxis(1) As ValueTile
    Private ReadOnly _overAtEye(1) As ValueTile
    Private ReadOnly _needed(1) As ValueTile

    ''' <summary>
    ''' Holds all 15 inputs in Tab order: both lens rows, then both rotations, then both
    ''' over-refraction rows, then vertex distance. Recalculate is wired to each of them, and entry
    ''' 0 gets focus when the page is shown.
    ''' </summary>
    Private ReadOnly _order As New List(Of StepValue)
    ''' <summary>
    ''' Holds the last result per eye from Recalculate. ResultsText reads these rather than
    ''' recomputing, so they must have been filled at least once, which LoadValues does in the
    ''' constructor.
    ''' </summary>
    Private ReadOnly _results(1) As OverRefractionResult
    ''' <summary>
    ''' While True, Recalculate returns at once. This stops a half-written set of inputs from being
    ''' computed or saved to settings.
    ''' </summary>
    Private _loading As Boolean

    ''' <summary>
    ''' Set from outside the page; while it is Nothing, the "From fitting" button does nothing.
    ''' </summary>
    Public Property FittingSource As FittingPage

    Public Sub New()
        Title = Lang.Tr("Soft toric over-refraction")
        Subtitle = Lang.Tr("The new soft toric lens from the lens being worn, the angle it sits at and the over-refraction")
        HelpTopic = "calculations"

        Dim copyBtn = AddHeaderButton(Lang.Tr("Copy results"), ButtonKind.Ghost, Theme.IconCopy)
        Dim resetBtn = AddHeaderButton(Lang.Tr("Reset all"), ButtonKind.Ghost, Theme.IconRefresh)
        AddHandler copyBtn.Click, Sub() CopyResults()
        AddHandler resetBtn.Click, Sub() ResetAll()

        For e As Integer = 0 To 1
            _lSph(e) = Box(Fitting.SphereMin, Fitting.SphereMax, Fitting.SphereStep, Function(v) Fitting.Power(v))
            _lCyl(e) = Box(Fitting.CylinderMin, Fitting.CylinderMax, Fitting.CylinderStep, Function(v) Fitting.Cylinder(v))
            _lAxis(e) = AxisBox()
            ' Rotation runs symmetrically from -RotationMax to +RotationMax and is shown as a
            ' whole number through CInt; the sign gives the direction described in its tooltip.
            _rotation(e) = New StepValue() With {
                .Minimum = -Fitting.RotationMax, .Maximum = Fitting.RotationMax, .Increment = Fitting.RotationStep, .TypedIncrement = 1, .Formatter = Function(v) Fitting.Rotation(CInt(v))}
            _lensView(e) = New LensOrientationView()

            ' The over-refraction boxes use fixed bounds (sphere -10 to 10, cylinder from -6)
            ' rather than Fitting's lens minimums.
            _oSph(e) = Box(-10, 10, Fitting.SphereStep, Function(v) Fitting.Power(v))
            _oCyl(e) = Box(-6, Fitting.CylinderMax, Fitting.CylinderStep, Function(v) Fitting.Cylinder(v))
            _oAxis(e) = AxisBox()

            _nSph(e) = New ValueTile()
            _nCyl(e) = New ValueTile()
            _nAxis(e) = New ValueTile()
            _onEyeAxis(e) = DetailTile()
            _overAtEye(e) = DetailTile()
            _needed(e) = DetailTile()
        Next

        _vd = New StepValue() With {.Minimum = Fitting.VertexMin, .Maximum = Fitting.VertexMax, .Increment = 1,
            .Formatter = Function(v) v.ToString("0", CultureInfo.InvariantCulture), .Width = 80, .Height = 38}

        _order.AddRange({_lSph(0), _lCyl(0), _lAxis(0), _lSph(1), _lCyl(1), _lAxis(1),
                         _rotation(0), _rotation(1), _oSph(0), _oCyl(0), _oAxis(0),
                         _oSph(1), _oCyl(1), _oAxis(1), _vd})
        ' A change in any listed box, including the vertex distance, recomputes both eyes.
        For Each sv In _order
            AddHandler sv.ValueChanged, Sub() Recalculate()
        Next

        Tips()

        Dim scroller As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True,
            .BackColor = Theme.Canvas, .Padding = New Padding(0, 0, 4, 12)}
        ' A minimum scroll width of 980 px makes the panel scroll horizontally below that width
        ' instead of squeezing the two cards.
        scroller.AutoScrollMinSize = New Size(980, 0)

        Dim topRow = Row(2, 57, 43)
        topRow.Controls.Add(BuildLens(), 0, 0)
        topRow.Controls.Add(BuildOverRefraction(), 1, 0)
        Dim resultRow = Row(1, 100)
        resultRow.Controls.Add(BuildResult(), 0, 0)

        Dim intro = Theme.MakeLabel(Lang.Tr("Check the new lens on the eye: its fit, its orientation and the vision, before ordering."), True)
        intro.Dock = DockStyle.Top
        intro.Padding = New Padding(4, 2, 4, 6)

        scroller.Controls.Add(intro)
        scroller.Controls.Add(resultRow)
        scroller.Controls.Add(topRow)
        Content.Controls.Add(scroller)

        ' Runs last, after every box and tile exists, so its closing Recalculate can fill the
        ' tiles and _results.
        LoadValues()
    End Sub

    Private Shared Function Box(min As Decimal, max As Decimal, stepBy As Decimal, fmt As Func(Of Decimal, String)) As StepValue
        Return New StepValue() With {.Minimum = min, .Maximum = max, .Increment = stepBy, .Formatter = fmt}
    End Function

    ''' <summary>
    ''' Axes run from 1 to 180 and wrap, so there is no 0; the resets use 180 for a horizontal axis.
    ''' </summary>
    Private Shared Function AxisBox() As StepValue
        Return New StepValue() With {.Minimum = 1, .Maximum = 180, .Increment = Fitting.AxisStep, .TypedIncrement = 1,
            .Wrap = True, .Formatter = Function(v) Fitting.Axis(CInt(v))}
    End Function

    Private Shared Function DetailTile() As ValueTile
        Return New ValueTile() With {.Font = New Font("Segoe UI", 9.75F)}
    End Function

    Private Sub Tips()
        Dim eyes = {Lang.Tr("Right eye"), Lang.Tr("Left eye")}
        For e As Integer = 0 To 1
            Tip.SetToolTip(_lSph(e), Lang.Tr("Soft toric lens being worn, {0}: sphere", eyes(e)))
            Tip.SetToolTip(_lCyl(e), Lang.Tr("Soft toric lens being worn, {0}: cylinder", eyes(e)))
            Tip.SetToolTip(_lAxis(e), Lang.Tr("Soft toric lens being worn, {0}: axis as labelled", eyes(e)))
            Tip.SetToolTip(_rotation(e), Lang.Tr("How far the trial toric lens settles from its intended position, {0}: up = to the left (clockwise as you look at the eye), down = to the right", eyes(e)))
            Tip.SetToolTip(_lensView(e), Lang.Tr("The lens marks as you look at the eye, {0}", eyes(e)))
            Tip.SetToolTip(_oSph(e), Lang.Tr("Spectacle over-refraction, {0}: sphere", eyes(e)))
            Tip.SetToolTip(_oCyl(e), Lang.Tr("Spectacle over-refraction, {0}: cylinder", eyes(e)))
            Tip.SetToolTip(_oAxis(e), Lang.Tr("Spectacle over-refraction, {0}: axis", eyes(e)))
            Tip.SetToolTip(_onEyeAxis(e), Lang.Tr("Where the cylinder axis of the lens being worn actually is on the eye, {0}", eyes(e)))
            Tip.SetToolTip(_overAtEye(e), Lang.Tr("The over-refraction taken to the eye (vertex distance), {0}", eyes(e)))
            Tip.SetToolTip(_needed(e), Lang.Tr("The lens on the eye and the over-refraction combined, before the axis is compensated for rotation, {0}", eyes(e)))
        Next
        Tip.SetToolTip(_vd, Lang.Tr("Vertex distance of the over-refraction, in mm"))
    End Sub

    Private Function BuildLens() As Control
        Dim grid = EyeGrid({Lang.Tr("Sph"), Lang.Tr("Cyl"), Lang.Tr("Axis"), Lang.Tr("Lens rotation"), ""},
            Function(e) New Control() {_lSph(e), _lCyl(e), _lAxis(e), _rotation(e), _lensView(e)}, 2)

        Dim actions As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .BackColor = Theme.Surface,
            .Margin = New Padding(0)}
        Dim fit As ModernButton = ModernButton.Create(Lang.Tr("From fitting"), ButtonKind.Ghost, Theme.IconForward)
        fit.Margin = New Padding(0, 0, 6, 0)
        Tip.SetToolTip(fit, Lang.Tr("The soft toric lens and lens rotation from the Fitting page"))
        AddHandler fit.Click, Sub() TakeFromFitting()
        actions.Controls.Add(fit)
        actions.Controls.Add(ResetButton(AddressOf ResetLens, Lang.Tr("Plano, no cylinder, axis 180 and no rotation")))

        Dim note = Theme.MakeLabel(Lang.Tr("The axis as labelled on the lens, and how far its marks sit from where they should be: to the left (clockwise as you look at the eye) or to the right."), True)
        note.Margin = New Padding(30, 8, 0, 0)
        note.MaximumSize = New Size(520, 0)
        Return MakeCard(Lang.Tr("Soft toric lens being worn"), actions, {grid, note})
    End Function

    Private Function BuildOverRefraction() As Control
        Dim grid = EyeGrid({Lang.Tr("Sph"), Lang.Tr("Cyl"), Lang.Tr("Axis")},
            Function(e) New Control() {_oSph(e), _oCyl(e), _oAxis(e)}, -1)

        Dim vertex As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .BackColor = Theme.Surface,
            .Margin = New Padding(30, 8, 0, 0)}
        Dim vdLabel = Theme.MakeLabel(Lang.Tr("Vertex distance"), False)
        vdLabel.Margin = New Padding(0, 10, 10, 0)
        _vd.Margin = New Padding(0)
        Dim mm = Theme.MakeLabel(Lang.Tr("mm"), True)
        mm.Margin = New Padding(8, 10, 0, 0)
        vertex.Controls.Add(vdLabel)
        vertex.Controls.Add(_vd)
        vertex.Controls.Add(mm)

        Return MakeCard(Lang.Tr("Spectacle over-refraction"),
            ResetButton(AddressOf ResetOverRefraction, Lang.Tr("Plano, no cylinder, axis 180 and 12 mm vertex distance")), {grid, vertex})
    End Function

    Private Function BuildResult() As Control
        Dim grid = EyeGrid({Lang.Tr("Sph"), Lang.Tr("Cyl"), Lang.Tr("Axis"),
            Lang.Tr("Lens axis on the eye"), Lang.Tr("Over-refraction at the eye"), Lang.Tr("Needed on the eye")},
            Function(e) New Control() {_nSph(e), _nCyl(e), _nAxis(e), _onEyeAxis(e), _overAtEye(e), _needed(e)}, 2)
        Dim note = Theme.MakeLabel(Lang.Tr("The lens on the eye and the over-refraction are combined as crossed cylinders. The new lens is expected to sit at the same angle, so its axis is compensated by the same rotation (LARS)."), True)
        note.Margin = New Padding(30, 8, 0, 0)
        note.MaximumSize = New Size(900, 0)
        Return MakeCard(Lang.Tr("New soft toric lens"), Nothing, {grid, note})
    End Function

    ''' <summary>
    ''' Reads the worn lens from the boxes; CInt rounds any fractional axis or rotation to an
    ''' integer.
    ''' </summary>
    Private Function LensInput(eye As Integer) As EyeInput
        Return New EyeInput With {.Sphere = _lSph(eye).Value, .Cylinder = _lCyl(eye).Value,
            .Axis = CInt(_lAxis(eye).Value), .Rotation = CInt(_rotation(eye).Value)}
    End Function

    ''' <summary>
    ''' The over-refraction has no rotation, so that field keeps its EyeInput default.
    ''' </summary>
    Private Function OverInput(eye As Integer) As EyeInput
        Return New EyeInput With {.Sphere = _oSph(eye).Value, .Cylinder = _oCyl(eye).Value, .Axis = CInt(_oAxis(eye).Value)}
    End Function

    Private Sub LoadValues()
        Dim s = Program.Settings
        ' Saved inputs are restored when remembering is on or a resume state exists; otherwise
        ' every box starts from a default EyeInput and the vertex distance from
        ' Fitting.VertexDefault.
        Dim [resume] = s.RememberValues OrElse Program.ResumeState.HasValue
        _loading = True
        For e As Integer = 0 To 1
            Dim lens As EyeInput = If([resume], s.OrLens(e), New EyeInput())
            Dim over As EyeInput = If([resume], s.OrOver(e), New EyeInput())
            _lSph(e).SetQuietly(lens.Sphere)
            _lCyl(e).SetQuietly(lens.Cylinder)
            _lAxis(e).SetQuietly(lens.Axis)
            _rotation(e).SetQuietly(lens.Rotation)
            _oSph(e).SetQuietly(over.Sphere)
            _oCyl(e).SetQuietly(over.Cylinder)
            _oAxis(e).SetQuietly(over.Axis)
        Next
        ' The vertex distance is outside the per-eye loop because it is shared.
        _vd.SetQuietly(If([resume], s.OrVertexDistance, Fitting.VertexDefault))
        _loading = False
        Recalculate()
    End Sub

    Private Sub ResetLens()
        _loading = True
        For e As Integer = 0 To 1
            _lSph(e).SetQuietly(0)
            _lCyl(e).SetQuietly(0)
            ' Sets 180 rather than 0 because the axis boxes only accept 1 to 180.
            _lAxis(e).SetQuietly(180)
            _rotation(e).SetQuietly(0)
        Next
        _loading = False
        Recalculate()
        _lSph(0).Focus()
    End Sub

    Private Sub ResetOverRefraction()
        _loading = True
        For e As Integer = 0 To 1
            _oSph(e).SetQuietly(0)
            _oCyl(e).SetQuietly(0)
            _oAxis(e).SetQuietly(180)
        Next
        _vd.SetQuietly(Fitting.VertexDefault)
        _loading = False
        Recalculate()
        _oSph(0).Focus()
    End Sub

    ''' <summary>
    ''' Resets the over-refraction first so that focus ends on the right-eye lens sphere. Each reset
    ''' recalculates, so this runs Recalculate twice.
    ''' </summary>
    Public Sub ResetAll()
        ResetOverRefraction()
        ResetLens()
    End Sub

    Private Sub TakeFromFitting()
        If FittingSource Is Nothing Then Return
        _loading = True
        For e As Integer = 0 To 1
            Dim r = FittingSource.Result(e)
            ' An eye with no fitting result keeps its current lens and rotation.
            If r Is Nothing Then Continue For
            _lSph(e).SetQuietly(r.ToricSphere)
            _lCyl(e).SetQuietly(r.ToricCylinder)
            _lAxis(e).SetQuietly(r.ToricAxis)
            _rotation(e).SetQuietly(r.ToricRotation)
        Next
        _loading = False
        Recalculate()
    End Sub

    Private Sub Recalculate()
        ' Skipped during bulk loads; the loader calls this again once all boxes hold their final
        ' values.
        If _loading Then Return
        For e As Integer = 0 To 1
            Dim lens = LensInput(e)
            Dim over = OverInput(e)
            ' The result carries the new lens, the lens axis as it sits on the eye, the
            ' over-refraction moved to the eye by the vertex distance, the combined power needed,
            ' and the rotation.
            Dim r = OverRefraction.Resolve(lens, over, _vd.Value)
            _results(e) = r

            _nSph(e).SetValue(Fitting.Power(r.NewLens.Sphere), Nothing)
            _nCyl(e).SetValue(Fitting.Cylinder(r.NewLens.Cylinder), Nothing)
            ' The new axis is highlighted only when the rotation is non-zero, because only then
            ' has the axis been shifted for rotation.
            _nAxis(e).SetValue(Fitting.Axis(CInt(r.NewLens.Axis)), If(r.Rotation <> 0, Theme.Primary, Color.Empty))
            ' With rotation, the on-eye axis is followed by two spaces and the rotation in
            ' brackets; with none, only the axis is shown.
            _onEyeAxis(e).SetValue(Fitting.Axis(r.AxisOnEye) & If(r.Rotation <> 0, "  (" & Fitting.Rotation(r.Rotation) & ")", ""), Nothing)
            _overAtEye(e).SetValue(OverRefraction.Text(r.OverRefractionAtEye), Nothing)
            _needed(e).SetValue(OverRefraction.Text(r.NeededOnEye), Nothing)

            _lensView(e).Rotation = r.Rotation

            ' Inputs are written to settings on every recalculation, whatever RememberValues is;
            ' that flag only controls whether LoadValues reads them back.
            Program.Settings.OrLens(e) = lens
            Program.Settings.OrOver(e) = over
        Next
        Program.Settings.OrVertexDistance = _vd.Value
    End Sub

    Public Overrides Sub OnShownPage()
        MyBase.OnShownPage()
        ' Focuses the first box only if no input already has focus, so returning to the page keeps
        ' the user's place.
        If Not _order.Any(Function(b) b.Focused) Then _order(0).Focus()
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Tab and Shift+Tab move through _order and wrap at both ends. Adding Count keeps the
        ' dividend non-negative: with 15 boxes, Shift+Tab from index 0 gives (0 - 1 + 15) Mod 15 =
        ' 14, the vertex distance, and Tab from 14 gives 15 Mod 15 = 0.
        If keyData = Keys.Tab OrElse keyData = (Keys.Shift Or Keys.Tab) Then
            Dim i = _order.FindIndex(Function(b) b.Focused)
            ' If none of the listed boxes has focus, the key falls through to the base handling.
            If i >= 0 Then
                _order(((i + If(keyData = Keys.Tab, 1, -1) + _order.Count) Mod _order.Count)).Focus()
                Return True
            End If
        ElseIf keyData = (Keys.Control Or Keys.C) Then
            CopyResults()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Public Function ResultsText() As String
        Dim sb As New System.Text.StringBuilder()
        ' The heading carries the current date and time in the user's culture.
        sb.AppendLine("Minerex Contact Lens Fitting Tool – " & Lang.Tr("Soft toric over-refraction") & " – " & DateTime.Now.ToString("g", CultureInfo.CurrentCulture))
        sb.AppendLine()
        For e As Integer = 0 To 1
            ' Results come from the cache filled by Recalculate, while lens and over-refraction
            ' are read fresh from the boxes.
            Dim r = _results(e)
            Dim lens = LensInput(e)
            Dim over = OverInput(e)
            sb.AppendLine(If(e = 0, Lang.Tr("Right eye"), Lang.Tr("Left eye")))
            ' The rotation is added only when it is non-zero.
            sb.AppendLine("  " & Lang.Tr("Soft toric lens being worn") & ": " & Fitting.Prescription(lens) &
                If(lens.Rotation <> 0, "   (" & Lang.Tr("Lens rotation") & " " & Fitting.Rotation(lens.Rotation) & ")", ""))
            sb.AppendLine("  " & Lang.Tr("Spectacle over-refraction") & ": " & Fitting.Prescription(over) & "   (" &
                Lang.Tr("Vertex distance") & " " & _vd.Value.ToString("0", CultureInfo.InvariantCulture) & " " & Lang.Tr("mm") & ")")
            sb.AppendLine("  " & Lang.Tr("New soft toric lens") & ": " & OverRefraction.Text(r.NewLens))
        Next
        sb.AppendLine()
        sb.AppendLine(Lang.Tr("Check the new lens on the eye: its fit, its orientation and the vision, before ordering."))
        Return sb.ToString()
    End Function

    Public Sub CopyResults()
        ' A clipboard failure, such as another process holding the clipboard, is shown as a
        ' warning with the exception's message instead of being thrown to the caller.
        Try
            Clipboard.SetText(ResultsText())
        Catch ex As Exception
            MessageDialog.Show(FindForm(), Lang.Tr("The results could not be copied:") & Environment.NewLine & ex.Message,
                Program.ProductTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        End Try
    End Sub

End Class
