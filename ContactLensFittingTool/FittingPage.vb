''' <summary> Contact lens parameters: values are entered by the user and the results flow from them, so there is no
''' mid page Calculate button. </summary>
Public Class FittingPage
    Inherits CardPage

    ''' <summary>
    ''' Each per-eye array holds two elements: index 0 is the right eye and index 1 the left,
    ''' matching the order of the eye names in Tips and the right/left arguments passed to ShowNote.
    ''' </summary>
    Private ReadOnly _sph(1), _cyl(1), _axis(1), _k1(1), _k2(1) As StepValue
    Private ReadOnly _vd As StepValue
    Private ReadOnly _msSpec(1), _msOc(1), _f1(1), _f2(1), _astig(1) As ValueTile
    Private ReadOnly _rgpBozr(1), _rgpTd(1), _rgpRx(1) As ValueTile
    Private ReadOnly _softBozr(1), _softTd(1), _softRx(1) As ValueTile
    Private ReadOnly _torBozr(1), _torTd(1), _torSph(1), _torCyl(1), _torAxis(1) As ValueTile
    Private ReadOnly _rotation(1) As StepValue
    Private ReadOnly _lensView(1) As LensOrientationView
    Private ReadOnly _rotationNote As New Label
    Private ReadOnly _rgpNote As New Label
    Private ReadOnly _softNote As New Label
    ''' <summary>
    ''' Holds the editable boxes in Tab order. The same list decides which boxes trigger Recalculate
    ''' and which box OnShownPage focuses first.
    ''' </summary>
    Private ReadOnly _order As New List(Of StepValue)
    ''' <summary>
    ''' Caches the last EyeResult per eye so Result, ResultsText and the notes can read it without
    ''' recalculating. It is filled by the Recalculate call at the end of LoadValues.
    ''' </summary>
    Private ReadOnly _results(1) As EyeResult
    ''' <summary>
    ''' Set while a batch of boxes is written so Recalculate returns early. Each batch sets it,
    ''' writes the values, clears it and then calls Recalculate once, so the results are computed
    ''' from the complete new set rather than a half-updated one.
    ''' </summary>
    Private _loading As Boolean

    ''' <summary> Raised whenever the inputs change and the results are recalculated. </summary>
    Public Event Changed As EventHandler

    Public Sub New()
        Title = Lang.Tr("Contact lens fitting")
        Subtitle = Lang.Tr("Starting lens parameters from the spectacle prescription and keratometry")
        HelpTopic = "calculations"

        Dim copyButton = AddHeaderButton(Lang.Tr("Copy results"), ButtonKind.Ghost, Theme.IconCopy)
        Dim resetButton = AddHeaderButton(Lang.Tr("Reset all"), ButtonKind.Ghost, Theme.IconRefresh)
        AddHandler copyButton.Click, Sub() CopyResults()
        AddHandler resetButton.Click, Sub() ResetAll()

        For i = 0 To 1
            _sph(i) = PowerBox(Fitting.SphereMin, Fitting.SphereMax, Fitting.SphereStep, Function(v) Fitting.Power(v))
            _cyl(i) = PowerBox(Fitting.CylinderMin, Fitting.CylinderMax, Fitting.CylinderStep, Function(v) Fitting.Cylinder(v))
            ' The axis runs from 1 to 180 with wrapping, so there is no axis 0. Resets use 180 for
            ' "no axis".
            _axis(i) = New StepValue With {.Minimum = 1, .Maximum = 180, .Increment = Fitting.AxisStep,
                .TypedIncrement = 1, .Wrap = True, .Formatter = Function(v) Fitting.Axis(v)}
            _k1(i) = PowerBox(Fitting.KMin, Fitting.KMax, Fitting.KStep, Function(v) Fitting.Mm(v))
            _k2(i) = PowerBox(Fitting.KMin, Fitting.KMax, Fitting.KStep, Function(v) Fitting.Mm(v))
            _msSpec(i) = New ValueTile : _msOc(i) = New ValueTile
            _f1(i) = New ValueTile : _f2(i) = New ValueTile : _astig(i) = New ValueTile
            _rgpBozr(i) = New ValueTile : _rgpTd(i) = New ValueTile : _rgpRx(i) = New ValueTile
            _softBozr(i) = New ValueTile : _softTd(i) = New ValueTile : _softRx(i) = New ValueTile
            _torBozr(i) = New ValueTile : _torTd(i) = New ValueTile : _torSph(i) = New ValueTile
            _torCyl(i) = New ValueTile : _torAxis(i) = New ValueTile
            ' Rotation is symmetric about zero. Zero means the lens sits where intended, and
            ' Recalculate tests for it when highlighting the axis and showing the rotation note.
            _rotation(i) = New StepValue With {.Minimum = -Fitting.RotationMax, .Maximum = Fitting.RotationMax, .Increment = Fitting.RotationStep,
                .TypedIncrement = 1, .Formatter = Function(v) Fitting.Rotation(v)}
            _lensView(i) = New LensOrientationView
        Next

        ' The vertex distance is shown as a whole number with invariant formatting, so the display
        ' does not depend on the user's decimal separator.
        _vd = New StepValue With {.Minimum = Fitting.VertexMin, .Maximum = Fitting.VertexMax, .Increment = 1,
            .Formatter = Function(v) v.ToString("0", Globalization.CultureInfo.InvariantCulture)}
        _vd.Width = 80

        ' Keyboard order: right eye, left eye, then vertex distance, so Tab walks along a row.
        _order.AddRange(New StepValue() {_sph(0), _cyl(0), _axis(0), _sph(1), _cyl(1), _axis(1), _vd,
                _k1(0), _k2(0), _k1(1), _k2(1), _rotation(0), _rotation(1)})
        ' Every box in the keyboard order, including the vertex distance and both rotation boxes,
        ' recomputes all results on any change. _vd must already exist when the list is built,
        ' which is why it is created before the AddRange above.
        For Each sv In _order
            AddHandler sv.ValueChanged, Sub() Recalculate()
        Next

        ' Tooltips are attached only after the loop, because they reference the boxes and tiles
        ' created there.
        Tips()

        ' Five cards: prescription beside keratometry, RGP beside soft spherical, then the toric soft below.
        Dim scroller As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Theme.Canvas,
            .Padding = New Padding(0, 0, 4, 12)}
        ' A minimum scroll width keeps the two-column rows from being squeezed in a narrow window.
        ' Below 980 pixels the panel scrolls horizontally instead.
        scroller.AutoScrollMinSize = New Size(980, 0)

        Dim prescKera = Row(2, 50.0F, 50.0F)
        prescKera.Controls.Add(BuildPrescription(), 0, 0)
        prescKera.Controls.Add(BuildKeratometry(), 1, 0)

        Dim rgpSoft = Row(2, 50.0F, 50.0F)
        rgpSoft.Controls.Add(BuildRgp(), 0, 0)
        rgpSoft.Controls.Add(BuildSoft(), 1, 0)

        Dim toric = Row(1, 100.0F)
        toric.Controls.Add(BuildToric(), 0, 0)

        Dim legal = Theme.MakeLabel(Lang.Tr("These are starting points only. Confirm every lens by trial fitting, " &
            "use your clinical judgement and follow the manufacturer's fitting guide before ordering."), True)
        legal.Dock = DockStyle.Top
        legal.AutoSize = True
        legal.Padding = New Padding(4, 2, 4, 6)

        ' Docked Top stacks in reverse order, so the last child added is the first one shown.
        scroller.Controls.Add(legal)
        scroller.Controls.Add(toric)
        scroller.Controls.Add(rgpSoft)
        scroller.Controls.Add(prescKera)
        Content.Controls.Add(scroller)

        ' Loading runs last because its Recalculate writes into the tiles and notes, which must
        ' already be built and placed in the cards.
        LoadValues()
    End Sub

    ''' <summary>
    ''' Builds a stepped numeric box for a range, step size and display formatter. It is used for
    ''' sphere, cylinder and both corneal radii.
    ''' </summary>
    Private Shared Function PowerBox(min As Decimal, max As Decimal, stepBy As Decimal,
                                     fmt As Func(Of Decimal, String)) As StepValue
        Return New StepValue With {.Minimum = min, .Maximum = max, .Increment = stepBy, .Formatter = fmt}
    End Function

    Private Sub Tips()
        Dim eyes = New String() {Lang.Tr("Right eye"), Lang.Tr("Left eye")}
        For i = 0 To 1
            Tip.SetToolTip(_sph(i), Lang.Tr("Spectacle prescription, {0}: sphere", eyes(i)))
            Tip.SetToolTip(_cyl(i), Lang.Tr("Spectacle prescription, {0}: cylinder (minus)", eyes(i)))
            Tip.SetToolTip(_axis(i), Lang.Tr("Spectacle prescription, {0}: axis", eyes(i)))
            Tip.SetToolTip(_msSpec(i), Lang.Tr("Mean sphere in the spectacle plane, {0}", eyes(i)))
            Tip.SetToolTip(_msOc(i), Lang.Tr("Mean sphere in the ocular plane, {0}", eyes(i)))
            Tip.SetToolTip(_k1(i), Lang.Tr("Corneal radius (K) along the first meridian, {0}", eyes(i)))
            Tip.SetToolTip(_k2(i), Lang.Tr("Corneal radius (K) along the second meridian, {0}", eyes(i)))
            Tip.SetToolTip(_f1(i), Lang.Tr("Corneal power along the first meridian, {0}", eyes(i)))
            Tip.SetToolTip(_f2(i), Lang.Tr("Corneal power along the second meridian, {0}", eyes(i)))
            Tip.SetToolTip(_astig(i), Lang.Tr("Corneal astigmatism, {0}", eyes(i)))
            Tip.SetToolTip(_rotation(i), Lang.Tr("How far the trial toric lens settles from its intended " &
                "position, {0}: up = to the left (clockwise as you look at the eye), down = to the right", eyes(i)))
            Tip.SetToolTip(_lensView(i), Lang.Tr("The lens marks as you look at the eye, {0}", eyes(i)))
            Tip.SetToolTip(_torAxis(i), Lang.Tr("Axis to order, {0}: the spectacle axis compensated for the lens " &
                "rotation", eyes(i)))
        Next
        Tip.SetToolTip(_vd, Lang.Tr("Vertex distance of the spectacle prescription, in mm"))
    End Sub

    Private Function BuildPrescription() As Control
        Dim grid = EyeGrid(New String() {Lang.Tr("Sph"), Lang.Tr("Cyl"), Lang.Tr("Axis"), Lang.Tr("MS spectacle"),
            Lang.Tr("MS ocular")}, Function(e) New Control() {_sph(e), _cyl(e), _axis(e), _msSpec(e), _msOc(e)}, 2)

        Dim vdRow As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .BackColor = Theme.Surface,
            .Margin = New Padding(30, 8, 0, 0)}
        Dim vdCaption = Theme.MakeLabel(Lang.Tr("Vertex distance"), False)
        vdCaption.Margin = New Padding(0, 10, 10, 0)
        _vd.Height = 38
        _vd.Margin = New Padding(0)
        Dim vdUnit = Theme.MakeLabel(Lang.Tr("mm"), True)
        vdUnit.Margin = New Padding(8, 10, 0, 0)
        vdRow.Controls.Add(vdCaption)
        vdRow.Controls.Add(_vd)
        vdRow.Controls.Add(vdUnit)

        Return MakeCard(Lang.Tr("Spectacle prescription"),
            ResetButton(AddressOf ResetPrescription, Lang.Tr("Plano, no cylinder, axis 180 and 12 mm vertex distance")),
            grid, vdRow)
    End Function

    Private Function BuildKeratometry() As Control
        Dim grid = EyeGrid(New String() {Lang.Tr("K1 (mm)"), Lang.Tr("K2 (mm)"), Lang.Tr("F1 (D)"), Lang.Tr("F2 (D)"),
            Lang.Tr("Corneal astig.")}, Function(e) New Control() {_k1(e), _k2(e), _f1(e), _f2(e), _astig(e)}, 1)
        Dim rowNote = Theme.MakeLabel(Lang.Tr("Corneal radii in mm; the powers use the keratometer index (337.5 / r)."), True)
        rowNote.Margin = New Padding(30, 10, 0, 0)
        rowNote.MaximumSize = New Size(440, 0)
        Return MakeCard(Lang.Tr("Keratometry"),
            ResetButton(AddressOf ResetKeratometry, Lang.Tr("7.50 mm in both meridians")), grid, rowNote)
    End Function

    Private Function BuildRgp() As Control
        Dim grid = EyeGrid(New String() {Lang.Tr("BOZR"), Lang.Tr("TD"), Lang.Tr("Power")},
            Function(e) New Control() {_rgpBozr(e), _rgpTd(e), _rgpRx(e)}, -1)
        Return MakeCard(Lang.Tr("Rigid gas permeable"), Nothing, grid, NoteLabel(_rgpNote))
    End Function

    Private Function BuildSoft() As Control
        Dim grid = EyeGrid(New String() {Lang.Tr("BOZR"), Lang.Tr("TD"), Lang.Tr("Power")},
            Function(e) New Control() {_softBozr(e), _softTd(e), _softRx(e)}, -1)
        Return MakeCard(Lang.Tr("Soft spherical"), Nothing, grid, NoteLabel(_softNote))
    End Function

    Private Function BuildToric() As Control
        Dim grid = EyeGrid(New String() {Lang.Tr("BOZR"), Lang.Tr("TD"), Lang.Tr("Sph"), Lang.Tr("Cyl"), Lang.Tr("Axis"),
            Lang.Tr("Lens rotation"), ""}, Function(e) New Control() {_torBozr(e), _torTd(e), _torSph(e), _torCyl(e),
            _torAxis(e), _rotation(e), _lensView(e)}, 4)
        Dim lensNote = Theme.MakeLabel(Lang.Tr("Lens orientation: if the trial lens settles rotated, enter how far " &
            "its marks are from where they should be. Rotation to the left (clockwise as you look at the eye) is " &
            "added to the axis and rotation to the right is subtracted (LARS)."), True)
        lensNote.Margin = New Padding(30, 8, 0, 0)
        lensNote.MaximumSize = New Size(900, 0)
        ' Clears only the two rotation boxes, using the same batch pattern as the other resets, so
        ' the toric results fall back to the unrotated spectacle axis in one recalculation.
        Dim noRotation = ResetButton(Sub()
                                         _loading = True
                                         _rotation(0).SetQuietly(0)
                                         _rotation(1).SetQuietly(0)
                                         _loading = False
                                         Recalculate()
                                     End Sub, Lang.Tr("No lens rotation"))
        Return MakeCard(Lang.Tr("Soft toric"), noRotation, grid, lensNote, NoteLabel(_rotationNote))
    End Function

    ''' <summary> The eye as entered. </summary>
    Public Function Input(eye As Integer) As EyeInput
        ' Reads the live box values rather than the cached results. Axis and rotation pass through
        ' CInt, which rounds to the nearest whole number with ties to even, so 2.5 would become 2.
        Return New EyeInput With {.Sphere = _sph(eye).Value, .Cylinder = _cyl(eye).Value,
            .Axis = CInt(_axis(eye).Value), .K1 = _k1(eye).Value, .K2 = _k2(eye).Value,
            .Rotation = CInt(_rotation(eye).Value)}
    End Function

    Public ReadOnly Property VertexDistance As Decimal
        Get
            Return _vd.Value
        End Get
    End Property

    ''' <summary>
    ''' Returns the result from the most recent recalculation. After a Changed event it matches the
    ''' inputs that raised it.
    ''' </summary>
    Public Function Result(eye As Integer) As EyeResult
        Return _results(eye)
    End Function

    Private Sub LoadValues()
        Dim s = Program.Settings
        ' Values are restored from settings when the user asked to remember them or when a resumed
        ' state exists. Otherwise each eye starts from a new EyeInput and the default vertex
        ' distance. Recalculate writes every change back to these same settings, so what is
        ' restored is what was last on screen.
        Dim restore = s.RememberValues OrElse Program.ResumeState IsNot Nothing
        _loading = True
        For i = 0 To 1
            ' Picks the remembered eye when restoring, or a fresh EyeInput otherwise.
            Dim e = If(restore, s.Eyes(i), New EyeInput)
            _sph(i).SetQuietly(e.Sphere)
            _cyl(i).SetQuietly(e.Cylinder)
            _axis(i).SetQuietly(e.Axis)
            _k1(i).SetQuietly(e.K1)
            _k2(i).SetQuietly(e.K2)
            _rotation(i).SetQuietly(e.Rotation)
        Next
        _vd.SetQuietly(If(restore, s.VertexDistance, Fitting.VertexDefault))
        _loading = False
        Recalculate()
    End Sub

    ''' <summary>
    ''' Restores plano sphere, zero cylinder, axis 180 and the default vertex distance for both
    ''' eyes. It then puts focus on the right-eye sphere so typing can resume at the start of the
    ''' keyboard order.
    ''' </summary>
    Private Sub ResetPrescription()
        _loading = True
        For i = 0 To 1
            _sph(i).SetQuietly(0)
            _cyl(i).SetQuietly(0)
            _axis(i).SetQuietly(180)
        Next
        _vd.SetQuietly(Fitting.VertexDefault)
        _loading = False
        Recalculate()
        _sph(0).Focus()
    End Sub

    ''' <summary>
    ''' Puts both radii of both eyes back to the default K and focuses the right-eye K1 box.
    ''' </summary>
    Private Sub ResetKeratometry()
        _loading = True
        For i = 0 To 1
            _k1(i).SetQuietly(Fitting.KDefault)
            _k2(i).SetQuietly(Fitting.KDefault)
        Next
        _loading = False
        Recalculate()
        _k1(0).Focus()
    End Sub

    ''' <summary>
    ''' The rotation boxes are set before the two resets. Each reset ends with its own
    ''' recalculation, so the last one sees every cleared value. The prescription reset runs last,
    ''' so focus ends on the right-eye sphere.
    ''' </summary>
    Public Sub ResetAll()
        _rotation(0).SetQuietly(0)
        _rotation(1).SetQuietly(0)
        ResetKeratometry()
        ResetPrescription()
    End Sub

    Private Sub Recalculate()
        If _loading Then Return
        ' Plus and minus powers get a red or blue tint. Lighter tints are used on a dark theme so
        ' they stay readable against the darker background.
        Dim plusColour = If(Theme.Current.IsDark, Color.FromArgb(245, 125, 115), Color.FromArgb(200, 0, 0))
        Dim minusColour = If(Theme.Current.IsDark, Color.FromArgb(125, 175, 245), Color.FromArgb(0, 0, 200))
        For i = 0 To 1
            Dim eye = Input(i)
            ' Both eyes share the single vertex distance from the prescription card.
            Dim r = Fitting.Calculate(eye, _vd.Value)
            _results(i) = r

            ' The colour is chosen from the spectacle-plane mean sphere and applied to both
            ' mean-sphere tiles. For example, a mean sphere of -2.00 gets the minus colour in
            ' both, while exactly zero gets Color.Empty.
            Dim sphereCol = If(r.MeanSphereSpectacle > 0, plusColour, If(r.MeanSphereSpectacle < 0, minusColour, Color.Empty))
            _msSpec(i).SetValue(Fitting.Power(r.MeanSphereSpectacle), sphereCol)
            _msOc(i).SetValue(Fitting.Power(r.MeanSphereOcular), sphereCol)
            _f1(i).SetValue(Fitting.Mm(r.F1), Nothing)
            _f2(i).SetValue(Fitting.Mm(r.F2), Nothing)
            _astig(i).SetValue(Fitting.Mm(r.CornealAstigmatism), Nothing)

            _rgpBozr(i).SetValue(Fitting.Mm(r.RgpBozr), Nothing)
            _rgpTd(i).SetValue(Fitting.Mm(r.RgpDiameter), Nothing)
            _rgpRx(i).SetValue(Fitting.Power(r.RgpPower), Nothing)
            _softBozr(i).SetValue(Fitting.Mm(r.SoftBozr), Nothing)
            _softTd(i).SetValue(Fitting.Mm(r.SoftDiameter), Nothing)
            _softRx(i).SetValue(Fitting.Power(r.SoftPower), Nothing)

            ' The soft toric card repeats the soft spherical BOZR and diameter. Only its power and
            ' axis differ.
            _torBozr(i).SetValue(Fitting.Mm(r.SoftBozr), Nothing)
            _torTd(i).SetValue(Fitting.Mm(r.SoftDiameter), Nothing)
            _torSph(i).SetValue(Fitting.Power(r.ToricSphere), Nothing)
            _torCyl(i).SetValue(Fitting.Cylinder(r.ToricCylinder), Nothing)
            ' The ordered axis is highlighted whenever a nonzero rotation has been applied, so it
            ' stands out from the plain spectacle axis.
            _torAxis(i).SetValue(Fitting.Axis(r.ToricAxis), If(r.ToricRotation <> 0, Theme.Primary, Color.Empty))
            _lensView(i).Rotation = r.ToricRotation

            ' Saving the inputs on every recalculation is what lets LoadValues restore them on the
            ' next start.
            Program.Settings.Eyes(i) = eye
        Next
        Program.Settings.VertexDistance = _vd.Value

        ' Each note is driven by the flags of both eyes. ShowNote picks the right-eye, left-eye or
        ' both-eyes wording and hides the label when neither flag is set.
        ShowNote(_rgpNote, _results(0).SuggestToricRgp, _results(1).SuggestToricRgp,
            Lang.Tr("Astigmatism over 2 D in the right eye: consider a toric RGP."),
            Lang.Tr("Astigmatism over 2 D in the left eye: consider a toric RGP."),
            Lang.Tr("Astigmatism over 2 D in both eyes: consider toric RGPs."))
        ShowNote(_softNote, _results(0).SuggestToricSoft, _results(1).SuggestToricSoft,
            Lang.Tr("Astigmatism over 1 D in the right eye: consider a soft toric lens."),
            Lang.Tr("Astigmatism over 1 D in the left eye: consider a soft toric lens."),
            Lang.Tr("Astigmatism over 1 D in both eyes: consider soft toric lenses."))

        Dim rotationNotes As New List(Of String)
        For i = 0 To 1
            Dim r = _results(i)
            ' A note is added only for eyes with a nonzero rotation. Each note lists the ordered
            ' axis, the rotation and the original spectacle axis, so the compensation can be
            ' checked at a glance.
            If r.ToricRotation <> 0 Then _
                rotationNotes.Add(Lang.Tr("{0}: axis {1} for {2} rotation (spectacles {3})",
                    If(i = 0, Lang.Tr("Right eye"), Lang.Tr("Left eye")),
                    Fitting.Axis(r.ToricAxis), Fitting.Rotation(r.ToricRotation), Fitting.Axis(Input(i).Axis)))
        Next
        ' Notes for both eyes share one line, joined by a spaced dot. With no entries the text is
        ' empty and the label is hidden.
        _rotationNote.Text = String.Join("   ·   ", rotationNotes)
        _rotationNote.ForeColor = Theme.Primary
        _rotationNote.MaximumSize = New Size(900, 0)
        _rotationNote.Visible = rotationNotes.Count > 0
        ' Changed is raised only after the results, tiles and notes are all updated, so listeners
        ' reading Result or ResultsText see the new values.
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    Private Shared Sub ShowNote(l As Label, right As Boolean, left As Boolean,
                                rightText As String, leftText As String, bothText As String)
        ' The checks are nested. For example, right True and left False gives rightText; both
        ' False gives an empty string and the label is hidden.
        l.Text = If(right AndAlso left, bothText, If(right, rightText, If(left, leftText, "")))
        l.Visible = right OrElse left
    End Sub

    ''' <summary> Both eyes' spectacle prescriptions. </summary>
    Public Function PrescriptionSummary() As String
        ' Gives a one-line summary of both eyes' spectacle prescriptions, built from the current
        ' box values rather than the cached results.
        Return Lang.Tr("R") & "  " & Fitting.Prescription(Input(0)) & "      " &
            Lang.Tr("L") & "  " & Fitting.Prescription(Input(1))
    End Function

    Public Overrides Sub OnShownPage()
        MyBase.OnShownPage()
        ' Focus moves to the first box only when none of the keyboard-order boxes already has it.
        ' Returning to the page therefore keeps the box the user was in.
        If Not _order.Any(Function(b) b.Focused) Then _order(0).Focus()
    End Sub

    ''' <summary> Moves through the boxes in keyboard order with Tab and Shift+Tab; Ctrl+C copies the results. </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Tab and Shift+Tab are taken over only while one of the boxes in _order has focus.
        ' Otherwise the keys fall through to the normal handling.
        If keyData = Keys.Tab OrElse keyData = (Keys.Shift Or Keys.Tab) Then
            Dim i As Integer = _order.FindIndex(Function(b) b.Focused)
            If i >= 0 Then
                ' Adding Count before Mod keeps the operand non-negative, since VB's Mod keeps the
                ' sign of the dividend. With 13 boxes, Shift+Tab from index 0 gives (0 - 1 + 13)
                ' Mod 13 = 12, the left-eye rotation, and Tab from 12 wraps back to 0.
                Dim target = (i + If(keyData = Keys.Tab, 1, -1) + _order.Count) Mod _order.Count
                _order(target).Focus()
                Return True
            End If
        End If
        ' Ctrl+C copies the whole results text whenever this handler sees it, not a selection
        ' inside a box.
        If keyData = (Keys.Control Or Keys.C) Then
            CopyResults()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Builds a plain-text report in a fixed order: a header, the inputs, one block per lens type
    ''' with a right and a left line each, the toric suggestions that are currently visible, and a
    ''' closing reminder.
    ''' </summary>
    Public Function ResultsText() As String
        Dim sb = New Text.StringBuilder
        ' The header is stamped with the current date and time in the user's short general format.
        sb.AppendLine("Minerex Contact Lens Fitting Tool – " & Date.Now.ToString("g", Globalization.CultureInfo.CurrentCulture))
        sb.AppendLine()
        Dim r0 = _results(0), r1 = _results(1)
        Dim e0 = Input(0), e1 = Input(1)
        sb.AppendLine(Lang.Tr("Spectacle prescription") & ": " & Lang.Tr("R") & " " & Fitting.Prescription(e0) &
            "   " & Lang.Tr("L") & " " & Fitting.Prescription(e1) & "   (" & Lang.Tr("Vertex distance") & " " &
            _vd.Value.ToString("0", Globalization.CultureInfo.InvariantCulture) & " " & Lang.Tr("mm") & ")")
        sb.AppendLine(Lang.Tr("Keratometry") & ": " & Lang.Tr("R") & " " & Fitting.Mm(e0.K1) & " / " & Fitting.Mm(e0.K2) &
            "   " & Lang.Tr("L") & " " & Fitting.Mm(e1.K1) & " / " & Fitting.Mm(e1.K2) & " " & Lang.Tr("mm"))
        sb.AppendLine()
        Dim kinds = New String() {Lang.Tr("Rigid gas permeable"), Lang.Tr("Soft spherical"), Lang.Tr("Soft toric")}
        ' k selects the lens type (0 RGP, 1 soft spherical, 2 soft toric) and matches the order of
        ' the kinds array above.
        For k = 0 To 2
            sb.AppendLine(kinds(k))
            For e = 0 To 1
                ' Index 0 is the right eye, matching the R or L prefix written below.
                Dim result = If(e = 0, r0, r1)
                Dim line As String
                Select Case k
                    Case 0
                        line = String.Format("{0} {1}   {2} {3}   {4}", Lang.Tr("BOZR"), Fitting.Mm(result.RgpBozr),
                            Lang.Tr("TD"), Fitting.Mm(result.RgpDiameter), Fitting.Power(result.RgpPower))
                    Case 1
                        line = String.Format("{0} {1}   {2} {3}   {4}", Lang.Tr("BOZR"), Fitting.Mm(result.SoftBozr),
                            Lang.Tr("TD"), Fitting.Mm(result.SoftDiameter), Fitting.Power(result.SoftPower))
                    Case Else
                        line = String.Format("{0} {1}   {2} {3}   ", Lang.Tr("BOZR"), Fitting.Mm(result.SoftBozr),
                            Lang.Tr("TD"), Fitting.Mm(result.SoftDiameter)) &
                            String.Format("{0} / {1} × {2}", Fitting.Power(result.ToricSphere),
                            Fitting.Cylinder(result.ToricCylinder), Fitting.Axis(result.ToricAxis))
                        ' The rotation remark is appended only when the axis was actually
                        ' compensated, mirroring the highlight on the axis tile.
                        If result.ToricRotation <> 0 Then line &= "   (" &
                            Lang.Tr("compensated for {0} rotation", Fitting.Rotation(result.ToricRotation)) & ")"
                End Select
                sb.AppendLine("  " & If(e = 0, Lang.Tr("R"), Lang.Tr("L")) & "  " & line)
            Next
        Next
        ' The notes are included only when their labels are visible, so the report carries the
        ' same suggestions as the page.
        If _rgpNote.Visible Then sb.AppendLine().Append(_rgpNote.Text).AppendLine()
        If _softNote.Visible Then sb.AppendLine(_softNote.Text)
        sb.AppendLine()
        sb.AppendLine(Lang.Tr("Starting points only: confirm by trial fitting."))
        Return sb.ToString()
    End Function

    Public Sub CopyResults()
        Try
            ' Writing to the clipboard can throw, for example when the clipboard is busy. The
            ' failure is reported in a warning dialog instead of escaping the click handler.
            Clipboard.SetText(ResultsText())
        Catch ex As Exception
            MessageDialog.Show(FindForm(), Lang.Tr("The results could not be copied:") & Environment.NewLine &
                ex.Message, Program.ProductTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning,
                MessageBoxDefaultButton.Button1)
        End Try
    End Sub

End Class
