''' <summary>
''' A spherocylindrical lens: its sphere and cylinder in dioptres and its
''' cylinder axis in degrees.
''' </summary>
Public Structure SphCyl
    Public Sub New(sphere As Double, cylinder As Double, axis As Double)
        Me.Sphere = sphere
        Me.Cylinder = cylinder
        Me.Axis = axis
    End Sub

    Public Sphere As Double
    Public Cylinder As Double
    Public Axis As Double
End Structure

''' <summary>
''' The answer worked out from an over refraction: which new lens to fit on
''' the rotating lens already on the eye, and the numbers that produce it.
''' </summary>
Public NotInheritable Class OverRefractionResult
    Public Property NewLens As SphCyl            ' Lens to order
    Public Property AxisOnEye As Integer         ' Axis of the current lens as the eye sees it
    Public Property OverRefractionAtEye As SphCyl ' Over refraction at the ocular plane
    Public Property NeededOnEye As SphCyl        ' The lens and the over refraction combined
    Public Property Rotation As Integer
End Class

''' <summary>
''' Over refraction (clinical use): a rotating spherocylindrical lens is read
''' with a trial lens held in a fixed frame before it. The over refraction is
''' taken to the ocular plane and added, as power vectors, to the lens at the
''' axis it actually sits at on the eye; the sum is rounded and its axis turned
''' by the lens rotation to give the axis to order.
''' </summary>
Public NotInheritable Class OverRefraction
    Private Sub New()
    End Sub

    ''' <summary>Works the answer from the rotating lens and the over refraction
    ''' read over it. Both are taken at the one vertex distance. Where the
    ''' resulting cylinder rounds to zero the axis is given as 180 deg</summary>
    Public Shared Function Resolve(lens As EyeInput, over As EyeInput, vertexMm As Decimal) As OverRefractionResult
        Dim result As New OverRefractionResult With {.Rotation = lens.Rotation}
        ' The vertex distance is in millimetres, as typed.
        Dim v As Double = vertexMm

        ' The over refraction at the eye, each principal meridian taken to
        ' the ocular plane at the vertex distance
        Dim overSphere As Double = over.Sphere
        Dim overCylinder As Double = over.Cylinder
        Dim sphereAtEye As Double = Fitting.OcularPlane(overSphere, v)
        ' Each principal meridian is taken to the ocular plane on its own, and the cylinder is
        ' rebuilt as their difference, because vertexing a sphere and a cylinder apart gives a
        ' different answer.
        Dim cylinderAtEye As Double = Fitting.OcularPlane(overSphere + overCylinder, v) - sphereAtEye
        result.OverRefractionAtEye = New SphCyl(sphereAtEye, cylinderAtEye, over.Axis)

        ' The axis the old lens now sits at on the eye, turned against its rotation
        result.AxisOnEye = Fitting.CompensatedAxis(lens.Axis, -lens.Rotation)

        ' The lens and the over refraction combined in the vector plane at
        ' the axis on the eye, then rounded to the nearest quarter
        Dim combined As SphCyl = Add(New SphCyl(lens.Sphere, lens.Cylinder, result.AxisOnEye), result.OverRefractionAtEye)
        ' Kept unrounded so the figures before rounding can be shown.
        result.NeededOnEye = combined
        ' Sphere and cylinder are rounded apart, after the vector sum and never before it.
        Dim eyeSphere As Double = Fitting.RoundToQuarter(combined.Sphere)
        Dim eyeCylinder As Double = Fitting.RoundToQuarter(combined.Cylinder)
        ' The axis to order is the combined axis turned by the lens rotation
        Dim axis As Integer = If(eyeCylinder = 0, 180, Fitting.CompensatedAxis(CInt(combined.Axis), lens.Rotation))
        result.NewLens = New SphCyl(eyeSphere, eyeCylinder, axis)
        Return result
    End Function

    ''' <summary>Adds two lenses as power vectors (M, J0, J45), so two torics
    ''' never combine at more than the sum of their cylinders</summary>
    Public Shared Function Add(a As SphCyl, b As SphCyl) As SphCyl
        ' Example: -1.00 × 180 plus -1.00 × 90 gives M = -1, J0 = 0.5 - 0.5 = 0 and J45 = 0,
        ' which is -1.00 DS.
        Dim va = ToVector(a)
        Dim vb = ToVector(b)
        Return FromVector(va.M + vb.M, va.J0 + vb.J0, va.J45 + vb.J45)
    End Function

    Private Shared Function ToVector(p As SphCyl) As PowerVector
        ' The angle is doubled because an axis repeats every 180 degrees, not every 360.
        Dim axisRadians As Double = p.Axis * Math.PI / 180
        Return New PowerVector With {
            .M = p.Sphere + p.Cylinder / 2,
            .J0 = -p.Cylinder / 2 * Math.Cos(2 * axisRadians),
            .J45 = -p.Cylinder / 2 * Math.Sin(2 * axisRadians)}
    End Function

    Private Shared Function FromVector(m As Double, j0 As Double, j45 As Double) As SphCyl
        Dim half As Double = Math.Sqrt(j0 * j0 + j45 * j45)
        ' The cylinder is never positive, so the result is always in minus-cylinder form.
        Dim cylinder As Double = -2 * half
        Dim axis As Double = 180
        ' Below this size the direction is only rounding noise, so the axis stays at 180.
        If half > 0.000001 Then
            axis = Math.Atan2(j45, j0) * 180 / Math.PI / 2
            ' Atan2 halved gives -90 to 90 degrees, and this maps it into 0 to 180 with 0
            ' becoming 180. Example: J0 = 0 and J45 = -0.5 give -45, which becomes 135.
            If axis <= 0 Then axis += 180
        End If
        ' This undoes M = S + C / 2.
        Return New SphCyl(m - cylinder / 2, cylinder, axis)
    End Function

    ''' <summary>A phrase for a result: a sphere alone where there is no
    ''' cylinder, otherwise a sphere with a minus cylinder and its axis, the
    ''' axis carried as 1 to 180 degrees</summary>
    Public Shared Function Text(p As SphCyl) As String
        ' Rounding to two places treats tiny floating residue as no cylinder.
        If Math.Round(p.Cylinder, 2) = 0 Then Return Fitting.Power(p.Sphere) & " " & Lang.Tr("DS")
        Dim axis = CInt(p.Axis)
        ' An axis that rounds to 0 or below is shown one turn on, so 0 becomes 180.
        If axis <= 0 Then axis += 180
        Return Fitting.Power(p.Sphere) & " / " & Fitting.Cylinder(p.Cylinder) & " × " & Fitting.Axis(axis)
    End Function

    Private Structure PowerVector
        Public M As Double
        Public J0 As Double
        Public J45 As Double
    End Structure

End Class
