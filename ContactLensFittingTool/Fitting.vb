''' <summary> Input values for one eye. </summary>
Public NotInheritable Class EyeInput
    ''' <summary> Spectacle plane sphere (D). </summary>
    Public Property Sphere As Decimal
    ''' <summary> Spectacle plane cylinder (D). </summary>
    Public Property Cylinder As Decimal
    ''' <summary> Cylinder axis (classic form). </summary>
    Public Property Axis As Integer = 180
    ''' <summary> Keratometer reading 1, radius (mm). </summary>
    Public Property K1 As Decimal = 7.5D
    ''' <summary> Keratometer reading 2, radius (mm). </summary>
    Public Property K2 As Decimal = 7.5D
    ''' <summary> Toric lens rotation offset, in degrees. </summary>
    Public Property Rotation As Integer
End Class

''' <summary>
''' Values calculated for an eye.
''' </summary>
Public NotInheritable Class EyeResult
    ''' <summary> Mean sphere at the spectacle plane, 2 decimals (D). </summary>
    Public Property MeanSphereSpectacle As Double
    ''' <summary> Mean sphere at the ocular plane, 2 decimals (D). </summary>
    Public Property MeanSphereOcular As Double

    ''' <summary> K1 converted to power, 2 decimals (D). </summary>
    Public Property F1 As Double
    ''' <summary> K2 converted to power, 2 decimals (D). </summary>
    Public Property F2 As Double
    ''' <summary> Corneal astigmatism, 2 decimals (D). </summary>
    Public Property CornealAstigmatism As Double

    ''' <summary> Rigid: BOZR, 2 decimals (mm). </summary>
    Public Property RgpBozr As Double
    ''' <summary> Rigid initial diameter, 2 decimals (mm). </summary>
    Public Property RgpDiameter As Double
    ''' <summary> Rigid lens power, rounded to 0.25 (D). </summary>
    Public Property RgpPower As Double

    ''' <summary> Soft: BOZR (mm). </summary>
    Public Property SoftBozr As Double
    ''' <summary> Soft initial diameter, rounded to 0.5 (mm). </summary>
    Public Property SoftDiameter As Double
    ''' <summary> Soft lens power, rounded to 0.25 (D). </summary>
    Public Property SoftPower As Double

    ''' <summary> Sphere at the ocular plane, rounded to 0.25. </summary>
    Public Property ToricSphere As Double
    ''' <summary> Cylinder at the ocular plane, rounded to 0.25. </summary>
    Public Property ToricCylinder As Double
    ''' <summary> Axis corrected for lens rotation, classic form (1..180). </summary>
    Public Property ToricAxis As Integer
    ''' <summary> Rotation offset to display as "N°". </summary>
    Public Property ToricRotation As Integer
    ''' <summary> True if the input cylinder is stronger than -2.0 D (rigid): suggest a toric lens. </summary>
    Public Property SuggestToricRgp As Boolean
    ''' <summary> True if the input cylinder is stronger than -1.0 D (soft): suggest a toric lens. </summary>
    Public Property SuggestToricSoft As Boolean
End Class

''' <summary>
''' Pure logic: ocular-plane power, keratometry in D/mm, corneal-curvature and BOZR
''' approximations, toric rotation.
''' </summary>
Public NotInheritable Class Fitting
    ''' <summary>
    ''' Only shared members are used, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' These limits and steps are not enforced by Calculate, so callers keep input inside them. At
    ''' the extremes, 30 D at 30 mm gives a divisor of 0.1 in OcularPlane.
    ''' </summary>
    Public Const SphereMin As Decimal = -30D
    Public Const SphereMax As Decimal = 30D
    Public Const SphereStep As Decimal = 0.25D
    Public Const CylinderMin As Decimal = -10D
    Public Const CylinderMax As Decimal = 0D
    Public Const CylinderStep As Decimal = 0.25D
    Public Const VertexMin As Decimal = 2D
    Public Const VertexMax As Decimal = 30D
    Public Const VertexDefault As Decimal = 12D
    Public Const KMin As Decimal = 5D
    Public Const KMax As Decimal = 11D
    Public Const KStep As Decimal = 0.05D
    Public Const KDefault As Decimal = 7.5D

    ''' <summary> Axis step, in degrees. </summary>
    Public Const AxisStep As Integer = 5
    ''' <summary> Maximum rotation offset (abs), in degrees. </summary>
    Public Const RotationMax As Integer = 45
    ''' <summary> Rotation step, in degrees. </summary>
    Public Const RotationStep As Integer = 5

    ''' <summary> Keratometer conversion constant: power (D) = 337.5 / radius (mm). </summary>
    Public Const KeratometerConstant As Double = 337.5

    Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    ''' <summary> Converts the spectacle power into ocular plane power. </summary>
    Public Shared Function OcularPlane(power As Double, vertexMm As Double) As Double
        ' F / (1 - d*F), with the vertex in metres. For example, -5.00 at 12 mm gives -4.72 and
        ' +5.00 gives +5.32, so minus powers weaken and plus powers strengthen.
        Return power / (1.0 - power * vertexMm / 1000.0)
    End Function

    ''' <summary> Axis corrected for lens rotation, in classic form (1..180). </summary>
    Public Shared Function CompensatedAxis(axis As Integer, rotation As Integer) As Integer
        ' VB Mod keeps the sign of the dividend, so a negative rotation can give -179..0. One +180
        ' always brings that into 1..180. For example, axis 10 with rotation -45 gives 145, and
        ' axis 180 with rotation 0 gives 180.
        Dim a As Integer = (axis + rotation) Mod 180
        If a <= 0 Then a += 180
        Return a
    End Function

    ''' <summary> Rounds to 0.25 D (the lens powers the lab works with). </summary>
    Public Shared Function RoundToQuarter(power As Double) As Double
        ' Math.Round rounds halves to even. -4.125 becomes -4.00, but -4.375 becomes -4.50.
        Return Math.Round(power / 0.25, 0) * 0.25
    End Function

    ''' <summary> Rounds to 0.5 mm. </summary>
    Public Shared Function RoundToHalf(mm As Double) As Double
        Return Math.Round(mm / 0.5, 0) * 0.5
    End Function

    ''' <summary> Rounds to 2 decimals — the precision used for intermediate computations and results. </summary>
    Private Shared Function R2(v As Double) As Double
        Return Math.Round(v, 2)
    End Function

    ''' <summary> Full computation for an eye, with the vertex distance. </summary>
    Public Shared Function Calculate(e As EyeInput, vertexMm As Decimal) As EyeResult
        Dim r As New EyeResult()

        Dim s As Double = Convert.ToDouble(e.Sphere)
        Dim c As Double = Convert.ToDouble(e.Cylinder)
        Dim v As Double = Convert.ToDouble(vertexMm)

        '-- Mean sphere at the spectacle plane --
        r.MeanSphereSpectacle = R2(s + c / 2.0)
        ' This is computed from the already rounded spectacle value. For example, -4.00 / -1.00 at
        ' 12 mm gives a mean of -4.50, then -4.27.
        r.MeanSphereOcular = R2(OcularPlane(r.MeanSphereSpectacle, v))

        '-- Corneal keratometry --
        Dim k1 As Double = Convert.ToDouble(e.K1)
        Dim k2 As Double = Convert.ToDouble(e.K2)
        ' For example, 337.5 / 7.8 = 43.27 D and 337.5 / 7.5 = 45.00 D, giving an astigmatism of
        ' 1.73.
        r.F1 = R2(KeratometerConstant / k1)
        r.F2 = R2(KeratometerConstant / k2)
        ' Abs makes the result independent of which reading is K1. It uses the rounded powers.
        r.CornealAstigmatism = R2(Math.Abs(r.F2 - r.F1))

        ' flatK holds the larger radius, the flatter meridian, and steepK the smaller, whatever
        ' order K1 and K2 were entered in.
        Dim flatK As Double = Math.Max(k1, k2)
        Dim steepK As Double = Math.Min(k1, k2)

        '-- Rigid BOZR, estimated from the corneal curvature --
        Dim rgpPowerCorrect As Double
        ' The bounds are inclusive and are compared against the 2-decimal astigmatism. Each band
        ' lowers the radius by 0.10 mm and takes a further 0.50 D off the rigid power.
        If r.CornealAstigmatism <= 1.55 Then
            r.RgpBozr = flatK
            rgpPowerCorrect = 0.0
        ElseIf r.CornealAstigmatism <= 3.05 Then
            r.RgpBozr = flatK - 0.1
            rgpPowerCorrect = 0.5
        Else
            r.RgpBozr = flatK - 0.2
            rgpPowerCorrect = 1.0
        End If
        ' Rounding removes binary residue such as 7.8 - 0.1 = 7.6999…
        r.RgpBozr = R2(r.RgpBozr)
        ' For example, a BOZR of 7.70 gives a diameter of 9.50.
        r.RgpDiameter = R2(r.RgpBozr + 1.8)
        r.RgpPower = RoundToQuarter(r.MeanSphereOcular - rgpPowerCorrect)

        '-- Soft --
        Dim meanK As Double = (flatK + steepK) / 2.0
        ' meanK is not rounded. For example, 7.80 and 7.50 give 7.65, which selects 8.5.
        If meanK < 7.5 Then
            r.SoftBozr = 8.2
        ElseIf meanK <= 8.1 Then
            r.SoftBozr = 8.5
        ElseIf meanK <= 8.5 Then
            r.SoftBozr = 8.8
        Else
            r.SoftBozr = 9.1
        End If
        ' The steep radius is moved 3/4 of the way to the flat one, then scaled. For example, 7.5
        ' and 7.8 give 14.36, which rounds to 14.5.
        r.SoftDiameter = RoundToHalf((steepK + 0.75 * (flatK - steepK)) * 1.6 + 2.0)
        r.SoftPower = RoundToQuarter(r.MeanSphereOcular)

        '-- Toric lens --
        Dim sphereDev As Double = OcularPlane(s, v)
        Dim cylinderDev As Double = OcularPlane(s + c, v)
        r.ToricSphere = RoundToQuarter(sphereDev)
        r.ToricCylinder = RoundToQuarter(cylinderDev - sphereDev)
        r.ToricAxis = CompensatedAxis(e.Axis, e.Rotation)
        r.ToricRotation = e.Rotation
        ' Both tests are strict and use the Decimal input, so exactly -2.00 or -1.00 does not
        ' trigger a suggestion.
        r.SuggestToricRgp = (e.Cylinder < -2D)
        r.SuggestToricSoft = (e.Cylinder < -1D)

        Return r
    End Function

#Region "Formatting"

    ''' <summary> Display formatting of power: signed, 2 decimals, translated "Pl" for 0. </summary>
    Public Shared Function Power(value As Double) As String
        ' Rounding happens before the zero test, so -0.004 shows as "Pl" rather than "-0.00".
        Dim v As Double = Math.Round(value, 2)
        If v = 0 Then Return Lang.Tr("Pl")
        ' The invariant culture keeps "." as the decimal separator whatever UI language is active.
        ' The sign is written explicitly so that plus powers get "+".
        Return If(v > 0, "+", "-") & Math.Abs(v).ToString("0.00", Inv)
    End Function

    ''' <summary> Display formatting of cylinder: signed, 2 decimals, "0.00" for 0. </summary>
    Public Shared Function Cylinder(value As Double) As String
        Dim v As Double = Math.Round(value, 2)
        ' Zero cylinder stays numeric here. Only Power uses "Pl".
        If v = 0 Then Return "0.00"
        Return If(v > 0, "+", "-") & Math.Abs(v).ToString("0.00", Inv)
    End Function

    ''' <summary> Display formatting of a distance in mm (BOZR radius), 2 decimals. </summary>
    Public Shared Function Mm(value As Double) As String
        Return value.ToString("0.00", Inv)
    End Function

    ''' <summary> Display formatting of the rotation: "N° L" / "M° R" / "0°". </summary>
    Public Shared Function Rotation(value As Integer) As String
        If value = 0 Then Return "0°"
        ' Positive means L and negative means R. The magnitude is passed, so the text never
        ' carries a minus sign.
        Return If(value > 0, Lang.Tr("{0}° L", value), Lang.Tr("{0}° R", -value))
    End Function

    ''' <summary> Display formatting of the axis (1..180) without degree mark. </summary>
    Public Shared Function Axis(value As Integer) As String
        Return value.ToString(Inv)
    End Function

    ''' <summary> Source prescription text as entered (without rounding). </summary>
    Public Shared Function Prescription(e As EyeInput) As String
        ' This is an exact Decimal comparison. A sphere-only prescription omits cylinder and axis.
        If e.Cylinder = 0D Then
            Return Power(Convert.ToDouble(e.Sphere)) & " " & Lang.Tr("DS")
        End If
        Return Power(Convert.ToDouble(e.Sphere)) & " / " & Cylinder(Convert.ToDouble(e.Cylinder)) &
            " × " & Axis(e.Axis)
    End Function

#End Region

End Class
